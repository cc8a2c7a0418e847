// The kinds of notes folder the notes readers make: the one folder of an older notes database,
// a folder of the iOS 9 database (a ZICCLOUDSYNCINGOBJECT row), and the "All" folder an account
// with several folders gets. Written from the readers that make them.
using System.Collections.Generic;
using System.Linq;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes
{
    public class LegacyNoteFolder : NoteFolder
    {
        public LegacyNoteFolder(NoteDbReader dbReader, NoteAccount account) : base(dbReader)
        {
            Parent = account;
        }

        /// <summary>
        /// One folder per account (store): its id is the account's.
        /// </summary>
        public override long FolderID => Parent?.AccountID ?? 0;
        public override Type FolderType => Type.Regular;
        public override string DisplayName => "Notes";
    }

    public class IOS9NoteFolder : NoteFolder
    {
        private Dictionary<string, object> DBRow { get; }

        public IOS9NoteFolder(NoteDbReader dbReader, Dictionary<string, object> dbRow) : base(dbReader)
        {
            DBRow = dbRow;
        }

        public override long FolderID => (long)DBRow["Z_PK"];

        /// <summary>
        /// ZFOLDERTYPE 1 is the trash ("Recently Deleted"); other folders are regular.
        /// </summary>
        public override Type FolderType => (long?)DBRow.ValueOrDefault("ZFOLDERTYPE") == 1 ? Type.Trash : Type.Regular;

        public override string DisplayName
            => DBRow.ValueOrDefault("ZTITLE2") as string ?? (FolderType == Type.Trash ? "Recently Deleted" : "Notes");
    }

    /// <summary>
    /// The notes of all the regular folders of an account, newest first.
    /// </summary>
    public class AllNoteFolder : NoteFolder
    {
        public AllNoteFolder() : base(null)
        {
        }

        /// <summary>
        /// Negative, so it never meets a folder row's id; one per account.
        /// </summary>
        public override long FolderID => -1 - (Parent?.AccountID ?? 0);
        public override Type FolderType => Type.All;
        public override string DisplayName => "All " + (Parent?.DisplayName ?? "Notes");

        private IEnumerable<NoteFolder> Folders
            => Parent?.Children.Where(f => f != this && f.FolderType == Type.Regular).ToList() ?? new List<NoteFolder>();

        public override int ChildrenCount
        {
            get => Folders.Sum(f => f.ChildrenCount);
            set { }
        }

        public override void Populate()
        {
            lock (this)
            {
                if (PopulateStatus != LoadingStatus.Unloaded) return;
                PopulateStatus = LoadingStatus.Loading;
            }
            var folders = Folders.ToList();
            folders.ForEach(f => f.Populate());
            Children = folders.SelectMany(f => f.Children).OrderByDescending(n => n.DateModified).ToList();
            PopulateStatus = LoadingStatus.Loaded;
        }
    }
}
