/*
 * Provides the single navigation node that roots all local backups. It is read-only and is shown
 * expanded in the navbar. Building it subscribes to MPDeviceBackup.AddedBackups and then scans the
 * backup search paths on a background task. For each backup reported, a child IELocalBackupFSI is
 * constructed with this node as its parent, and Children is then replaced with a fresh bag.
 * Children arrive through that event rather than through a load task, which is why
 * LoadChildrenTask returns null.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using iExplorer.Backup_Management;
using iExplorer.Properties;
using iExplorer.Utilities;

namespace iExplorer
{
    public class IEBackupAccessFSI : FileSystemItem
    {
        /// <summary>
        /// Created by the static initializer, so the subscription and the background scan start the
        /// first time the type is used.
        /// </summary>
        public static IEBackupAccessFSI SharedInstance { get; } = new IEBackupAccessFSI();

        private IEBackupAccessFSI() : base(FSItemType.LocalBackupRoot, true)
        {
            _displayName = "Browse iTunes Backups";
            this.setupAsFileOrFolder(true);
            IsExpandedInNavbar = true;

            // Subscribing before starting the scan ensures that backups found by that scan reach
            // the handler.
            MPDeviceBackup.AddedBackups += MPDeviceBackup_AddedBackups;
            System.Threading.Tasks.Task.Factory.StartNew(() =>
            {
                MPDeviceBackup.LoadBackupsInBackupSearchPaths();
            });
        }

        private void MPDeviceBackup_AddedBackups(List<MPDeviceBackup> backups)
        {
            // The new node is not kept here; this relies on the IELocalBackupFSI constructor to
            // attach itself under this parent.
            backups.ForEach(x => { var childFSI = new IELocalBackupFSI(this, x); });
            // Wrapping the current items in a new bag replaces the Children reference, even though
            // the set of items is unchanged.
            this.Children = new ConcurrentBag<FileSystemItem>(this.Children);
        }
        
        public override Tasks.IETask LoadChildrenTask
        {
            get
            {
                return null;
            }
        }

        public override FileSystemItem ParentNode
        {
            get
            {
                return FileSystemItem.Root;
            }
        }
        public override Controls.NavbarIconType NavbarIcon
        {
            get
            {
                return NavbarIconType.BackupRoot;
            }
        }
        public override bool IsReadOnly
        {
            get
            {
                return true;
            }
        }

        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get
            {
                return IECenterAreaViewMode.Backups;
            }
        }

        
    }
}
