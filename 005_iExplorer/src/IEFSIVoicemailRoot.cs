/*
 * Tree node for the voicemail in a backup. It has no child items and exposes an
 * IEVoicemailDatabase for the Voicemail view.
 */
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.Voicemail;

namespace iExplorer
{
    public class IEFSIVoicemailRoot : IEFileSystemItem
    {
        public IEVoicemailDatabase VoicemailDatabase { get; }
        
        public IEFSIVoicemailRoot(IEBackupFSI parentBackupFSI)
            : base(parentBackupFSI, FSItemType.VoicemailRoot, null, "Voicemail", readOnly:true)
        {
            ClearChildren_ThreadSafe();
            // This database is built from the parent backup item, whereas the notes and SMS
            // databases are given BackupRootFSI.
            VoicemailDatabase = new IEVoicemailDatabase(parentBackupFSI);
        }
        // The view reads the database: it is parsed when the item's children load, once the backup is ready.
        internal override System.Collections.Generic.List<FileSystemItem> _RefreshChildren()
        {
            // Nothing is loaded while the parent is null or its backup is not ready.
            if (ParentBackupFSI?.Backup.BackupIsReady == true) VoicemailDatabase.LoadDatabaseTask.StartAndWait(false);
            return null;
        }

        override public IECenterAreaViewMode CenterAreaViewMode { get { return IECenterAreaViewMode.Voicemail; } }
        override public IENavbarIconType NavbarIcon { get { return IENavbarIconType.VoiceMail; } }

        override public bool IsReadOnly => true;
        
        override public ContextMenu ContextMenu {
            get { return null; }
        }
    }
}
