/*
 * Acts as the "Voice Memos" navigation root of a backup. It creates a VoiceMemosDatabase for the
 * backup at construction. Refreshing children loads that database once the backup is ready but
 * yields no child items, and the center area switches to its voice-memo view. The root is
 * read-only and hides its navbar expander.
 */
using iExplorer.Database_Parsing.Backups.Voice_Memos;
using System.Collections.Generic;

namespace iExplorer.File_System_Item.Backups.Voice_Memos
{
    public class IEFSIVoiceMemosRoot : FileSystemItem
    {
        #region Properties

        VoiceMemosDatabase _Database;
        /// <summary>
        /// Holds the parsed Voice Memos database.
        /// </summary>
        public VoiceMemosDatabase Database
        {
            get { return _Database; }
            // A change notification is raised only when a different database is assigned.
            set { if (Equals(_Database, value)) return; _Database = value; OnPropertyChanged(); }
        }

        #endregion




        public IEFSIVoiceMemosRoot(IEBackupFSI parentBackupFSI) : base(parentBackupFSI, FSItemType.VoiceMemosRoot, displayName: "Voice Memos", isBrowsable: true)
        {
            Database = new VoiceMemosDatabase(parentBackupFSI);
        }

        #region Overrides

        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get
            {
                return IECenterAreaViewMode.VoiceMemos;
            }
        }

        internal override List<FileSystemItem> _RefreshChildren()
        {
            // Blocks until the database load task completes, but only when a parent backup exists
            // and is ready. Otherwise nothing is loaded.
            if (ParentBackupFSI?.Backup.BackupIsReady ?? false)
                Database.LoadDatabaseTask.StartAndWait(false);
            // Memos are not returned as children; this method returns null in every case.
            return null;
        }

        public override NavbarIconType NavbarIcon
        {
            get { return NavbarIconType.VoiceMemo; }
        }

        public override bool IsReadOnly
        {
            get
            {
                return true;
            }
        }

        public override bool NavbarExpanderIsVisible
        {
            get
            {
                return false;
            }
        }

        #endregion
    }
}
