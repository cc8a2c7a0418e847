/*
 * Acts as the top node of the navigation tree: a shared root that holds the backup-access item, an
 * optional local-drive item and one child per connected device. AddDeviceItem builds each device
 * root inside a background task, appends it, loads its children within that task and then
 * activates it. Device adds and removes replace the Children bag as a whole instead of changing it
 * in place. OnChildrenChanged raises change notices for the navbar list and the connection flag so
 * that bound views read them again. The root is read-only, cannot be removed and shows the welcome
 * view.
 */
#region Imports
using IDeviceLibrary;
using iExplorer.Disk_Mounting;
using iExplorer.Tasks;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
#endregion

namespace iExplorer
{
    public class IERootFSI : FileSystemItem
    {
        private static IERootFSI _sharedInstance;
        /// <summary>
        /// Created on first read. The constructor also registers itself, so whichever root is built
        /// first becomes the shared one.
        /// </summary>
        public static IERootFSI SharedInstance
        {
            get
            {
                if (_sharedInstance == null)
                {
                    _sharedInstance = new IERootFSI();
                }
                return _sharedInstance;
            }
        }
        private bool _doNotReshowConnectDeviceScreen = false;
        public bool doNotReshowConnectDeviceScreen
        {
            get
            {
                return _doNotReshowConnectDeviceScreen;
            }
            set
            {
                // Setting the value it already holds returns early, so no change notice is raised.
                if (_doNotReshowConnectDeviceScreen == value) { return; }
                _doNotReshowConnectDeviceScreen = value;
                OnPropertyChanged("doNotReshowConnectDeviceScreen");
            }
        }
        public override void OnChildrenChanged()
        {
            base.OnChildrenChanged();
            OnPropertyChanged("NavbarChildren");
            OnPropertyChanged("DeviceIsConnected");
        }
        public bool DeviceIsConnected
        {
            get
            {
                // True once any child has the Device type. With no device children, such as just
                // after startup, it is false.
                return Children.Any(x => x.FSIType == FSItemType.Device);
            }
        }
        public IERootFSI()
            : base(null, FSItemType.Root, null, "/", true)
        {
            if (_sharedInstance == null)
            {
                _sharedInstance = this;
            }
            setupAsFileOrFolder(true);
            // The root starts as the active item, which matches its Welcome center view.
            ActiveFSI = this;
            IELocalRootFSI pc_items = null;
            if (Properties.Settings.Default.ShowLocalDriveInNavBar)
            {
                pc_items = new IELocalRootFSI(this);
            }
            // Backup access is added first and the local-drive item second. Both are in place
            // before the child-loading task starts below.
            Children.Add(IEBackupAccessFSI.SharedInstance);
            if (Properties.Settings.Default.ShowLocalDriveInNavBar)
            {
                Children.Add(pc_items);
            }
            LoadChildrenTask.Start();
        }
        public override List<FileSystemItem> NavbarChildren
        {
            get
            {
                // Builds a new list on each read. OrderBy is stable, so items of equal rank keep
                // the bag's enumeration order, which the bag does not fix.
                return Children.OrderBy(x => x.FSITypeRank).ToList();
            }
        }
        public static List<IEDeviceRootFSI> DeviceRootFSIs
        {
            get
            {
                // Takes a snapshot from the shared root. Cast throws if a child of Device type is
                // not an IEDeviceRootFSI.
                return SharedInstance.Children.Where(fsi => fsi.FSIType == FSItemType.Device).Cast<IEDeviceRootFSI>().ToList();
            }
        }
        public void AddDeviceItem(DriveInfo di)
        {
            IETask addDeviceTask = new IETask(new Action(() =>
            {
                IEDeviceRootFSI dev_fsi = new IEDeviceRootFSI(di)
                {
                    IsExpandedInNavbar = true
                };
                AddChildNode(dev_fsi);
                // StartAndWait keeps this task waiting until the children are loaded, so
                // ActivateDirectory opens a filled directory.
                dev_fsi.LoadChildrenTask.StartAndWait();
                dev_fsi.ActivateDirectory();
            }), "Loading device");
            addDeviceTask.Start();
        }
        public void AddDeviceItem(MobileDevice device)
        {
            IETask addDeviceTask = new IETask(new Action(() =>
            {
                IEDeviceRootFSI dev_fsi = new IEDeviceRootFSI(IERootFSI.SharedInstance, device)
                {
                    IsExpandedInNavbar = true
                };
                AddChildNode(dev_fsi);
                dev_fsi.LoadChildrenTask.StartAndWait();
                dev_fsi.ActivateDirectory();
                // Auto-mount entries are loaded only for mobile devices, after the device has been
                // activated.
                AutoDiskMount.LoadAutoMountItems(dev_fsi);
            }), "Loading " + device.deviceName + "...");
            addDeviceTask.Start();
        }
        public void RemoveDeviceWithDriveName(string dName)
        {
            // Matches a child by the root directory name of its drive info. Children that are not
            // device roots, or that have no drive info, give null and never match. If nothing
            // matches, null is passed on.
            RemoveDeviceRootFSI(Children.FirstOrDefault(x => ((x as IEDeviceRootFSI)?._driveInfo)?.RootDirectory.Name == dName));
        }
        public void RemoveDeviceRootFSI(FileSystemItem devRootFSI)
        {
            // Removes the item from a list copy and builds a new bag from the result.
            Children = new ConcurrentBag<FileSystemItem>(Children.ToList().RemoveObject(devRootFSI));
        }
        public override bool CanBeRemoved
        {
            get
            {
                return false;
            }
        }
        /// <summary>
        /// A connected device: the item does not list itself in its parent, so the root takes it here.
        /// </summary>
        public override void AddChildNode(FileSystemItem thisChild)
        {
            // Append yields a new sequence, and the bag is rebuilt from it.
            Children = new ConcurrentBag<FileSystemItem>(Children.Append(thisChild));
        }

        // Display paths begin with the root crumb's name ("/iExplorer/<device>/Media/..."), as
        // the path control and the lookups by display path read them (the name "/" alone
        // made no part of the path).
        internal override string DisplayPath => "/iExplorer";

        public override bool IsTopMostType
        {
            get
            {
                return true;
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
                return IECenterAreaViewMode.Welcome;
            }
        }
        public IEnumerable<IEDeviceRootFSI> DeviceRoots
        {
            get
            {
                // Evaluated lazily, so each enumeration reflects the Children bag as it is at that
                // moment.
                return Children.Where(x => x.FSIType == FSItemType.Device).Cast<IEDeviceRootFSI>();
            }
        }
        public IEnumerable<IEDeviceRootFSI> iOSDeviceRoots
        {
            get
            {
                // Keeps only the device roots whose Device is set.
                return DeviceRoots.Where(x => x.Device != null);
            }
        }
    }
}
