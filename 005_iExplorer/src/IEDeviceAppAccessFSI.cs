/*
 * Presents the apps installed on a connected device as one read-only, mountable "Apps" folder
 * whose children are per-app directory items. On the first refresh it asks the device to load its
 * app bundles. For each entry in the device's app dictionary it then decides how much of the app's
 * storage can be reached, opens the matching device path through that app's service, and wraps the
 * result in a child item. The built list is cached in AllAppBundles, and later refreshes only
 * re-filter it. HideSystemApps narrows the shown list to user apps and raises change notices for
 * the filtered view.
 */
using iExplorer.File_System_Item.App_Access;
using iExplorer.Tasks;
using iExplorer.Utilities;
using IDeviceLibrary;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;

namespace iExplorer
{
    public class IEDeviceAppAccessFSI : FileSystemItem, INotifyPropertyChanged
    {
        public IEDeviceAppAccessFSI(FileSystemItem deviceParent) : base(deviceParent, FSItemType.AppAccess, null, "Apps", true) { }

        #region Private Fields

        /// <summary>
        /// Null until the first successful _RefreshChildren run; a non-null value is what makes
        /// later refreshes skip reloading from the device.
        /// </summary>
        private List<FileSystemItem> _allAppBundles;

        #endregion

        #region Public Properties

        public MobileDevice Device => DeviceRootFSI.Device;

        public override string MountedRelativePath => "Apps";
        
        public override bool HandlesContextMenu_Open => true;
        public override bool HandlesContextMenu_ExportToDestination => true;

        public override bool IsTopMostType => true;
        public override bool IsMountable => true;

        public List<FileSystemItem> AllAppBundles
        {
            get { return _allAppBundles; }
            set
            {
                if (Equals(_allAppBundles, value)) return;
                _allAppBundles = value;
                // Both names are raised because FilteredAppBundles is computed from this list and
                // has no setter of its own to notify.
                OnPropertyChanged(nameof(FilteredAppBundles));
                OnPropertyChanged(nameof(AllAppBundles));
            }
        }
        
        /// <summary>
        /// With HideSystemApps on (its default), keeps only children whose app data marks them as
        /// user apps, and a null AllAppBundles stays null; with it off, the cached list itself is
        /// returned.
        /// </summary>
        public List<FileSystemItem> FilteredAppBundles => HideSystemApps ? AllAppBundles?.Where(x => (x as IEDeviceAppDirectoryFSI).AppData.IsAppTypeUser).ToList() : AllAppBundles;

        #endregion Public Properties

        #region Children Handling

        internal override List<FileSystemItem> _RefreshChildren()
        {
            // Cache hit: the app list is not rebuilt once set, so toggling HideSystemApps only
            // changes which cached items are returned.
            if (AllAppBundles != null) return FilteredAppBundles;

            // Loading must come before reading AppData, which the load fills; a null dictionary
            // afterwards means no children and leaves the cache empty, so the next refresh tries
            // again.
            DeviceRootFSI.Device.LoadAppBundles();
            
            var appDictionary = DeviceRootFSI.Device.AppData;
            if (appDictionary == null) return null;

            var returnChildrenList = new List<IEDeviceAppDirectoryFSI>();
            
            foreach (var kvp in appDictionary)
            {
                // Each app gets its own task with its display name in the label, so progress is
                // shown per app.
                IETask.StartNewAndWait($"Loading {kvp.Value.DisplayName}...", () =>
                {
                    AppAccessType appAccessType = AccessTypeForAppDir(kvp.Value);

                    // Documents-only apps are opened at /Documents, and Root or None apps at the
                    // app's root "/", through the service named by the dictionary key.
                    string deviceFilePath = appAccessType == AppAccessType.Documents ? "/Documents" : "/";
                    DeviceFile devFile = Device.ServiceWithName(kvp.Key).GetDeviceFile(deviceFilePath);

                    string appName = kvp.Value.DisplayName;
                    appName = MPUtilities.RemoveInvalidFilenameChars(appName);

                    // Falls back to the dictionary key when the display name is empty or consists
                    // only of characters the sanitizer removes.
                    if (string.IsNullOrEmpty(appName))
                        appName = kvp.Key;

                    var app = new IEDeviceAppDirectoryFSI(this, devFile, appName, appAccessType, kvp.Value);

                    returnChildrenList.Add(app);
                });
            }

            // When the setting is on, apps with AccessType None are dropped before caching, so
            // they stay out of the list until the cache is rebuilt.
            var appsWithFileAccess = Properties.Settings.Default.ShowOnlyAppsWithFileAccess ? returnChildrenList.Where(x => x.AccessType != AppAccessType.None).ToList() : returnChildrenList;
            
            // Sorted by descending AccessType enum value, then alphabetically by display name
            // within each access type.
            AllAppBundles = appsWithFileAccess.OrderByDescending(x => x.AccessType).ThenBy(x => x.DisplayName).Cast<FileSystemItem>().ToList();
            
            return FilteredAppBundles;
        }

        #endregion

        #region Navbar rendering properties

        public override NavbarIconType NavbarIcon => NavbarIconType.Apps;

        public override bool IsReadOnly => true;

        public override Bitmap SpecialIcon => Properties.Resources.AppIcon;

        public override IESpecialIconStatus SpecialIconStatus => IESpecialIconStatus.Loaded;

        #endregion

        #region Awesome File Management

        /// <summary>
        /// Looks the app up by its service identifier among the current children; null when that
        /// app is absent.
        /// </summary>
        public IEDeviceAppDirectoryFSI FSIAwesomeFilesRoot => Children.Cast<IEDeviceAppDirectoryFSI>().FirstOrDefault(x => x.Service == "com.selmelin.AwesomeFiles");

        public IEDevicePathFSI FSIAwesomeFilesDocuments
        {
            get
            {
                // When the app only has Documents access, its device file was already opened at
                // /Documents, so the root item itself is the documents folder.
                if (FSIAwesomeFilesRoot?.AccessType == AppAccessType.Documents)
                    return FSIAwesomeFilesRoot;

                // Asked on the UI thread (the overview's button), the load is only started: it
                // waits on that thread.
                FSIAwesomeFilesRoot?.LoadChildrenIfNeeded();

                // With Root access the documents folder is a child named Documents; null if it
                // isn't among the loaded children.
                return FSIAwesomeFilesRoot?.Children.FirstOrDefault(x => x.DisplayName == "Documents") as IEDevicePathFSI;
            }
        }

        /// <summary>
        /// Restrictions apply only on devices above 8.3 and only to apps flagged restricted: those
        /// get Documents when file sharing is on and None otherwise. Example: a restricted app with
        /// file sharing gives Documents on a 9.0 device, but the same app gives Root on an 8.3
        /// device.
        /// </summary>
        public AppAccessType AccessTypeForAppDir(DeviceAppData appInfo)
        {
            // A new root access method has become available with iOS 9.
            // It does not extend to Apple's core apps, which are seemingly protected from future
            // prodding.  It still requires a "Shared Apps" (File Sharing) enabled bundle.
            if (AppRootIsRestricted)
            {
                if (appInfo.IsRestricted)
                {
                    if (appInfo.FileSharingEnabled)
                        return AppAccessType.Documents;

                    return AppAccessType.None;
                }
            }
            
            return AppAccessType.Root;
        }

        /// <summary>
        /// Lifted comparison: a null ProductVersion gives false, as does exactly 8.3, while 8.4 or
        /// 9.0 gives true.
        /// </summary>
        public bool AppRootIsRestricted => DeviceRootFSI.Device.ProductVersion?.CompareTo(new Version(8, 3)) > 0;
        
        #endregion

        #region Toggle Button Properties

        /// <summary>
        /// Defaults to hiding non-user apps.
        /// </summary>
        private bool _hideSystemApps = true;
        public bool HideSystemApps
        {
            get { return _hideSystemApps; }
            set
            {
                if (_hideSystemApps == value) return;
                _hideSystemApps = value;
                // The filtered view is announced before the children refresh so listeners see the
                // new filter, and the refresh then returns the re-filtered cached list.
                OnPropertyChanged(nameof(FilteredAppBundles));
                OnHideSystemAppsChanged();
                OnPropertyChanged(nameof(HideSystemApps));
            }
        }

        private void OnHideSystemAppsChanged()
        {
            RefreshChildren();
        }
        
        public string BtnShowAllAppsToolTip
        {
            get
            {
                string hiddenTooltip = "Show all apps, including those whose contents cannot be accessed.";
                string showingTooltip = "Show only apps whose contents can be accessed.";

                // The text depends on the ShowOnlyAppsWithFileAccess setting, not on
                // HideSystemApps: with the setting on, the button offers to show every app.
                return Properties.Settings.Default.ShowOnlyAppsWithFileAccess ? hiddenTooltip : showingTooltip;
            }
        }

        #endregion
    }
}
