/*
 * Serves as the root of one iCloud backup's file tree; its children are the backup's domains.
 * SetupChildren receives the domain records, sorts them, adds one IEICloudBackupPathFSI per domain
 * and rebuilds the Children bag. GetBackupPathFSI finds a domain child by display name, then walks
 * the slash-separated path below it. The parent must be an IEICloudBackupFSI, which also serves
 * file-list loading.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading.Tasks;
using ICloudBackup;
using iExplorer.Backup_Management;
using iExplorer.Properties;
using Odyssey.Binding;

namespace iExplorer
{
    class IEICloudBackupExplorerFSI : IEBackupExplorerFSI
    {
        public IEICloudBackupExplorerFSI(IEBackupFSI parentBackupFSI) : base(parentBackupFSI, FSItemType.DeviceBackupExplorer, null, "Backup Explorer", true)
        { }

        public override bool IsReadOnly
        {
            get
            {
                return true;
            }
        }

        public override IEBackupPathFSI GetBackupPathFSI(string domain, string path)
        {
            // find domain
            IEBackupPathFSI domainFsi = null;
            // Only the NotLoaded status triggers a refresh; in any other status, the search uses
            // whatever Children currently holds.
            if (ChildrenLoadingStatus == IEFSIChildrenLoadingStatus.NotLoaded)
            {
                this.RefreshChildren();
            }
            // Each child is cast as it is read, so a child of any other type throws
            // InvalidCastException.
            foreach (IEBackupPathFSI child in Children)
            {
                if (child.DisplayName == domain)
                {
                    domainFsi = child;
                    break;
                }
            }

            if  (domainFsi == null)
                return null;

            // Example: "Library/Preferences/a.plist" gives ["Library", "Preferences", "a.plist"];
            // a leading "/" adds an empty first segment.
            var pathsSplit = new List<string>(path.Split('/'));
            return domainFsi.FindGrandchildWithPath(pathsSplit) as IEBackupPathFSI;
        }

        /// <summary>
        /// Sorts the caller's list in place before building the children.
        /// </summary>
        public void SetupChildren(List<MBSFile> domains)
        {
            // sort them by app domains
            domains.Sort((first, second) => {
                var firstApp = first.Domain.StartsWith("App");
                var secondApp = second.Domain.StartsWith("App");

                // Domains starting with "App" sort after all others, and each group sorts by name.
                // Example: [AppDomain-b, MediaDomain, HomeDomain] becomes HomeDomain, MediaDomain,
                // AppDomain-b.
                if (firstApp != secondApp)
                    return firstApp ? 1 : -1;

                return first.Domain.CompareTo(second.Domain);
            });

            foreach (MBSFile domainFile in domains)
            {
                var newDomain = new IEICloudBackupPathFSI(this, (IEICloudBackupFSI)ParentNode, domainFile);
                Children.Add(newDomain);
            }
            Children = new ConcurrentBag<FileSystemItem>(Children);
        }

        public Task LoadFileList()
        {
            return ((IEICloudBackupFSI)this.ParentNode).LoadFileList();
        }
    }
}
