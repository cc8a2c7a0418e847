/*
 * Tree node for the messages in a backup. It has no child items and exposes an IESMSDatabase for
 * the SMS view. It also exposes the owner's number and name, taken from the nearest
 * DeviceBackupRoot ancestor.
 */
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.SMS;

namespace iExplorer
{
    public class IEFSISMSRoot : IEFileSystemItem
    {
        public readonly IESMSDatabase smsDatabase;
        string _meNumber;
        string _meName;

        public IEFSISMSRoot(IEBackupFSI parentBackup)
            : base(parentBackup, FSItemType.SMSRoot, null, "Messages", readOnly:true)
        {
            ClearChildren_ThreadSafe();
            smsDatabase = new IESMSDatabase(BackupRootFSI);
        }
        
        // The view reads the database: it is parsed when the item's children load, once the backup is ready.
        internal override System.Collections.Generic.List<FileSystemItem> _RefreshChildren()
        {
            // The database load starts only when the parent exists and its backup reports ready;
            // otherwise nothing is loaded.
            if (ParentBackupFSI?.Backup.BackupIsReady == true) smsDatabase.LoadDatabaseTask.StartAndWait(false);
            return null;
        }

        override public IECenterAreaViewMode CenterAreaViewMode { get { return IECenterAreaViewMode.SMS; } }
        override public IENavbarIconType NavbarIcon { get { return IENavbarIconType.SMS; } }

        override public bool IsReadOnly => true;
        
        override public ContextMenu ContextMenu {
            get { return null; }
        }

        public string MeNumber {
            get {
                // The value is copied from the backup ancestor on first use. A null result is not
                // cached, so the lookup is repeated on the next read.
                if (_meNumber == null) {
                    var fsiBackup = (IEBackupFSI)NearestAncestorOfType(FSItemType.DeviceBackupRoot);
                    if (fsiBackup != null) {
                        _meNumber = fsiBackup.MeNumber;
                    }
                }
                return _meNumber;
            }
        }

        public string MeName {
            get {
                // Same caching as MeNumber: looked up only while _meName is still null.
                if (_meName == null) {
                    var fsiBackup = (IEBackupFSI)NearestAncestorOfType(FSItemType.DeviceBackupRoot);
                    if (fsiBackup != null) {
                        _meName = fsiBackup.MeName;
                    }                    
                }
                return _meName;
            }
        }
    }
}
