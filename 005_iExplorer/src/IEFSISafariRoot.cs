using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.Safari;

namespace iExplorer
{
    /// <summary>
    /// Root node for a backup's Safari data. It has no tree children, and the database is built
    /// from the owning backup.
    /// </summary>
    public class IEFSISafariRoot : IEFileSystemItem
    {
        public IESafariDatabase SafariDatabase { get; }
        
        public IEFSISafariRoot(IEBackupFSI parentBackup)
            : base(parentBackup, FSItemType.SafariRoot, null, "Safari", readOnly:true)
        {
            // The Safari view draws from SafariDatabase, not from tree children.
            ClearChildren_ThreadSafe();
            SafariDatabase = new IESafariDatabase(BackupRootFSI);
        }

        // The view reads the database: it is parsed when the item's children load, once the backup is ready.
        internal override System.Collections.Generic.List<FileSystemItem> _RefreshChildren()
        {
            if (ParentBackupFSI?.Backup.BackupIsReady == true) SafariDatabase.LoadDatabaseTask.StartAndWait(false);
            return null;
        }

        override public IECenterAreaViewMode CenterAreaViewMode { get { return IECenterAreaViewMode.Safari; } }
        override public IENavbarIconType NavbarIcon { get { return IENavbarIconType.Safari; } }

        override public bool IsReadOnly => true;
        
        override public ContextMenu ContextMenu {
            get { return null; }
        }
    }
}
