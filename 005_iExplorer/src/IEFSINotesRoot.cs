/*
 * Tree node for the notes found in a backup. It has no child items of its own and exposes an
 * IENotesDatabase built from the backup root, which the Notes view reads.
 */
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.Notes;

namespace iExplorer
{
    public class IEFSINotesRoot : IEFileSystemItem
    {
        public readonly IENotesDatabase NotesDatabase;
        
        public IEFSINotesRoot(IEBackupFSI parentBackupFSI)
            : base(parentBackupFSI, FSItemType.NotesRoot, null, "Notes", readOnly:true)
        {
            ClearChildren_ThreadSafe();
            NotesDatabase = new IENotesDatabase(BackupRootFSI);
        }
        
        // The view reads the database: it is parsed when the item's children load, once the backup is ready.
        internal override System.Collections.Generic.List<FileSystemItem> _RefreshChildren()
        {
            // A null parent or a backup that is not ready makes the comparison false, so the
            // database load is not started.
            if (ParentBackupFSI?.Backup.BackupIsReady == true) NotesDatabase.LoadDatabaseTask.StartAndWait(false);
            // Null, so no tree children are produced.
            return null;
        }

        override public IECenterAreaViewMode CenterAreaViewMode { get { return IECenterAreaViewMode.Notes; } }
        override public IENavbarIconType NavbarIcon { get { return IENavbarIconType.Notes; } }
        
        override public bool IsReadOnly => true;
        
        override public ContextMenu ContextMenu {
            get { return null; }
        }
    }
}
