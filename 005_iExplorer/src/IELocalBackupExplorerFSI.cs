/*
 * Declares two classes for the "Backup Explorer" node of a backup. The abstract base holds a
 * load-state property that notifies on change, and declares lookup by domain and path. The local
 * implementation gets its backup through its parent, cast to IELocalBackupFSI. It builds its
 * children from the backup's DomainRoots, loading them first and blocking if they are still
 * missing, and produces one node per DomainGroup. Lookup first finds the domain by recursing
 * through the domain-level children, then walks the path below it. OnBackupCancelled resets both
 * load statuses so that the next refresh starts over.
 */
using iExplorer.Backup_Management;
using iExplorer.Controls;
using iExplorer.Properties;
using iExplorer.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;

namespace iExplorer
{
    public abstract class IEBackupExplorerFSI : FileSystemItem
    {
        public IEBackupExplorerFSI(FileSystemItem parentFSI, FSItemType fsiType, string relativePath, string displayName, bool isDirectory) : base(parentFSI, fsiType, relativePath, displayName, isDirectory) { }

        BackupLoadState _backupLoadState = BackupLoadState.NotLoaded;
        public BackupLoadState BackupExplorerLoadState
        {
            get { return _backupLoadState; }
            set
            {
                // PropertyChanged is raised only when the state actually changes.
                if (_backupLoadState == value)
                    return;

                _backupLoadState = value;
                OnPropertyChanged("BackupExplorerLoadState");
            }
        }
        public abstract IEBackupPathFSI GetBackupPathFSI(string domain, string path);
    }

    public class IELocalBackupExplorerFSI : IEBackupExplorerFSI
    {
        public IELocalBackupExplorerFSI(IEBackupFSI parentBackupFSI) : base(parentBackupFSI, FSItemType.DeviceBackupExplorer, null, "Backup Explorer", true) { }

        #region Variables
        public IDeviceLibrary.MobileDevice Device
        {
            get { return LocalBackupRootFSI.Device; }
        }

        /// <summary>
        /// The as cast yields null if the parent is not an IELocalBackupFSI. Device, DeviceBackup
        /// and refreshing then throw NullReferenceException.
        /// </summary>
        IELocalBackupFSI LocalBackupRootFSI
        {
            get { return this.BackupRootFSI as IELocalBackupFSI; }
        }
        #endregion
        #region Refreshing
        public override IEBackupPathFSI GetBackupPathFSI(string domain, string path)
        {
            // Returns null if the domain is not found, the path is not found, or the node found is
            // not an IELocalBackupPathFSI. Example: path "Library/Preferences" is walked as
            // ["Library", "Preferences"].
            return FindDomainFSI(this,domain)?.FindGrandchildWithPath(path.Split('/').ToList()) as IELocalBackupPathFSI;
        }

        internal override List<FileSystemItem> _RefreshChildren()
        {
            // A backup that needs a password yields no children.
            if (DeviceBackup.RequiresPassword)
                return null;

            // Blocks the refreshing thread until the domain roots load. If there is no load task,
            // DomainRoots stays null and OnDomainRootsLoaded returns null.
            if (LocalBackupRootFSI.Backup.DomainRoots == null)
                LocalBackupRootFSI.Backup.LoadDomainRoots?.StartAndWait(false);

            return OnDomainRootsLoaded();
        }

        IELocalBackupPathFSI FindDomainFSI(FileSystemItem root, string domain)
        {
            // Always waits on this explorer's own load task, even while recursing into child
            // nodes.
            LoadChildrenTask?.StartAndWait(false);
            foreach (IELocalBackupPathFSI child in root.Children)
            {
                // Only nodes with an empty relative path, meaning domain or group nodes, are
                // matched or searched into. A child with no DeviceBackupNode also passes this
                // test; it never matches a domain, but it is searched recursively.
                if (string.IsNullOrEmpty(child.DeviceBackupNode?.relativePath))
                {
                    if (child.DeviceBackupNode?.domain == domain)
                        return child;

                    var foundChild = FindDomainFSI(child, domain);
                    if (foundChild != null)
                        return foundChild;
                }
            }
            return null;
        }
        
        public List<FileSystemItem> OnDomainRootsLoaded()
        {
            if (LocalBackupRootFSI.Backup.DomainRoots == null)
                return null;

            // Groups are taken in order of first appearance. If any root in a group has a
            // DomainSubGroup, one group node wraps those roots. Otherwise the node wraps the root
            // whose domain equals the group name, or null if none does. Example: AppDomain-a
            // (group AppDomain, subgroup a) and HomeDomain (no subgroup) give a group node
            // AppDomain and a plain node HomeDomain.
            var newDomains = LocalBackupRootFSI.Backup.DomainRoots.Select(x => x.DomainGroup).Distinct().Select(groupName => {

                // If this node's relative path is blank and it has no subdomain, it is the domain itself
                var subGroup = LocalBackupRootFSI.Backup.DomainRoots.Where(x => x.DomainGroup == groupName && x.DomainSubGroup != null).ToList();
                if (subGroup.Count > 0)
                    return new IELocalBackupPathFSI(this, groupName, subGroup);
                
                var baseDomain = LocalBackupRootFSI.Backup.DomainRoots.Find(x => x.domain == groupName);
                return new IELocalBackupPathFSI(this, baseDomain);
            });
            // Select is lazy, so the state becomes Finished before ToList below actually creates
            // the nodes.
            BackupExplorerLoadState = BackupLoadState.Finished;
            return newDomains.Cast<FileSystemItem>().ToList();
        }

        public void OnBackupCancelled()
        {
            // Returning to NotLoaded makes the next access reload the domains from scratch.
            ChildrenLoadingStatus = IEFSIChildrenLoadingStatus.NotLoaded;
            BackupExplorerLoadState = BackupLoadState.NotLoaded;
        }
        #endregion

        public override NavbarIconType NavbarIcon
        {
            get
            {
                return NavbarIconType.BackupExplorer;
            }
        }
        public override bool IsReadOnly
        {
            get
            {
                return true;
            }
        }
        public override string MountedRelativePath
        {
            get
            {
                // The explorer is mounted under this fixed folder name.
                return "Backup Domains";
            }
        }

        public override bool IsMountable
        {
            get
            {
                return true;
            }
        }
        public override System.Drawing.Bitmap SpecialIcon
        {
            get
            {
                return Resources.Backups256;
            }
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get { return IESpecialIconStatus.Loaded; }
        }

        public override bool HandlesContextMenu_ViewInExplorer
        {
            get
            {
                return true;
            }
        }

        public override void Action_ViewInExplorer()
        {
            // Does nothing if the backup or its location is missing.
            if (this.DeviceBackup?.Location != null)
            {
                MPUtilities.RevealInExplorer(this.DeviceBackup.Location);
            }
        }

        public MPDeviceBackup DeviceBackup
        {
            get
            {
                return this.LocalBackupRootFSI.Backup;
            }
        }
        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get
            {
                return IECenterAreaViewMode.Explorer;
            }
        }
        public override bool RequiresDecryptedBackup
        {
            get
            {
                return false;
            }
        }
    }
}
