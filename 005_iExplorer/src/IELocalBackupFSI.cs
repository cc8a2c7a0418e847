// A local (iTunes) backup item: the backup of a connected device, or one found in the backup search
// paths. Written from its callers (the backup overview, the device root, the backup states).
namespace iExplorer
{
    /// <summary>
    /// A backup on this computer. Under a device it starts without a backup until one for the
    /// device is found (SetBackup); under the backups root it is made with its backup and adds
    /// itself to that root's children.
    /// </summary>
    public class IELocalBackupFSI : IEBackupFSI
    {
        public IELocalBackupFSI(IEDeviceRootFSI parent) : base(parent)
        {
        }

        public IELocalBackupFSI(IEBackupAccessFSI parent, MPDeviceBackup backup) : base(parent, backup?.Location)
        {
            parent?.AddChildNode_ThreadSafe(this);
        }

        /// <summary>
        /// Points the item at a backup found for its device; the explorer lists it again.
        /// </summary>
        public void SetBackup(MPDeviceBackup backup)
        {
            Backup = backup;
            fsi_BackupExplorer.ChildrenLoadingStatus = IEFSIChildrenLoadingStatus.NotLoaded;
            (fsi_BackupExplorer as IELocalBackupExplorerFSI)?.OnBackupCancelled();
            OnPropertyChanged(nameof(DisplayName));
        }

        /// <summary>
        /// The icon of the backup in the backups table.
        /// </summary>
        public System.Windows.Media.ImageSource Icon
        {
            get { return Utilities.MPUtilities.CreateBitmapSourceFromGdiBitmap(Properties.Resources.Backups256); }
        }

        /// <summary>
        /// When the backup was made (its Status.plist date, else its Info.plist date).
        /// </summary>
        public System.DateTime? BackupDate
        {
            get { return Backup?.StatusDate ?? Backup?.Date; }
        }
    }
}
