/*
 * Exposes file system items as Windows drive letters through a callback file system library. A
 * static registry, locked on its own list, keeps at most one IEMountDevice per item. Each instance
 * owns a callback object whose event handlers answer the OS's file requests by looking up
 * descendants of the connected item. Mounting and unmounting finish asynchronously: Mount and
 * Unmount set a waiting flag, and the library's mount and unmount callbacks clear it, set the
 * mounted state, and drop the registry entry on unmount. Every read and write first passes a
 * shared byte counter that, for unregistered use, saves the running total and refuses transfers
 * past the free cap, then posts an unmount-and-register step to the main window.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Utilities;


namespace iExplorer
{
    /// <summary>
    /// This class will handle the actual mounting of a device/files on that device.
    /// </summary>
    class IEMountDevice
    {
        /// <summary>
        /// The item this mount exposes. Every callback resolves its path relative to it with
        /// FindMountableDecendantWithPath, and GetMount and RemoveMount match registry entries
        /// against it by reference.
        /// </summary>
        private IEFileSystemItem _connectionFSI;
        /// <summary>
        /// Set only by CbFsMount and cleared only by CbFsUnmount, so it is true only once the
        /// library has reported the drive as mounted.
        /// </summary>
        private bool _isMounted = false;
        /// <summary>
        /// True from the moment Mount or Unmount starts until the library's mount or unmount
        /// callback fires. MountFSI, UnmountFSI, Mount and Unmount all return early while it is
        /// set, so a second request made during that window does nothing.
        /// </summary>
        private bool _isWaiting = false;
        /// <summary>
        /// One library object per mount, created in the constructor with every callback bound to
        /// this instance's handlers.
        /// </summary>
        private CallbackFS.CallbackFileSystem _cbfs;
        /// <summary>
        /// The drive string picked in Mount, for example "F:", kept so that CbFsMount can open that
        /// drive in a window once mounting completes.
        /// </summary>
        private string _mountDrivePath;
        /// <summary>
        /// A number unique to each instance, taken from _currentMountNumber. It is handed back to
        /// the library as the handle context for files that are opened or created.
        /// </summary>
        private int _mountNumber;
        /// <summary>
        /// The registry of mount objects, one per connected item. Each access to it in GetMount,
        /// RemoveMount, UnmountDevice and UnmountAll locks on the list itself.
        /// </summary>
        static private List<IEMountDevice> _allMounts = new List<IEMountDevice>();
        /// <summary>
        /// Incremented before use, so the first instance gets 101, the next 102, and so on.
        /// </summary>
        static private int _currentMountNumber = 100;
        /// <summary>
        /// Cleared by FirstRun. It is tested under the _allMounts lock in GetMount and
        /// UnmountDevice, so the library registration key is set once, before any callback object
        /// is constructed.
        /// </summary>
        static private bool _isFirstRun = true;

        /// <summary>
        /// These values match the Windows file attribute bits for read-only (0x1), directory (0x10)
        /// and normal (0x80), which FSIFileAttributes combines for the OS.
        /// </summary>
        private const uint FileAttributeReadOnly = 0x00000001;
        private const uint FileAttributeDirectory = 0x00000010;
        private const uint FileAttributeNormal = 0x00000080;


        ////////////////////////////////////////////////////////////////////////////////////////////////////
        #region Static Methods


        public static void MountFSI(IEFileSystemItem fsi)
        {
            // The demo-mode dialog's shared instance is touched before any of the checks below,
            // unless the app runs silently.
            if (!App.IsSilentMode)
                iExplorer.Disk_Mounting.IEDiskMountDemoModeDialog.SharedInstance();

            // Items that are not mountable are ignored without any message.
            if (!fsi.IsMountable)
                return;

            // Reading FreeModeBytesUsed runs the lazy setup, which loads the saved byte total. An
            // unregistered app at or above the cap (157,286,400 bytes) is refused here before any
            // mount object is made.
            if (RegistrationManager.SharedInstance.IsNotRegistered &&
                IEMountDevice.FreeModeBytesUsed >= FreeModeMaxBytes)
            {
                if (!App.IsSilentMode)
                    System.Windows.Forms.MessageBox.Show(
                        "The demo of iExplorer only allows 150 MB total to be transfered from your device in the disk mounting mode.  You have already exceeded that quota.  Please register iExplorer to use this feature again.");
                return;
            }

            
            // GetMount creates and registers the entry when none exists. A call for an item that
            // is already mounted or mid-transition reuses that entry and returns without acting.
            IEMountDevice device = GetMount(fsi, true);
            if (device._isMounted || device._isWaiting)
                return;
            // Mount throws when no drive letter from E to Z is free. MountFSI does not catch it,
            // so the caller sees the exception, as the auto-mount loop does.
            device.Mount();
        }


        /// <summary>
        /// Looks up without creating, and unmounts only an entry that is fully mounted and not
        /// already mid-transition. The lookup still calls LoadChildrenIfNeeded on the item.
        /// </summary>
        public static void UnmountFSI(IEFileSystemItem fsi)
        {
            IEMountDevice device = GetMount(fsi, false);
            if (device != null && device._isMounted && !device._isWaiting)
                device.Unmount();
        }

        /// <summary>
        /// Unmounts every mount whose connected item belongs to the given device root, then passes
        /// the root to IEAutoMountItem.UnsetDevice.
        /// </summary>
        public static void UnmountDevice(IEDeviceRootFSI devRootFSI)
        {
            List<IEMountDevice> mountDevs = new List<IEMountDevice>();
            IEDeviceRootFSI eachDevRootFSI;

            lock (IEMountDevice._allMounts)
            {
                // FirstRun is checked here as well as in GetMount, so the library key is set
                // whichever static entry point runs first.
                if (_isFirstRun)
                    FirstRun();

                foreach (IEMountDevice eachDev in IEMountDevice._allMounts)
                {
                    // Roots are compared by reference, so mounts of the device itself and of any
                    // item beneath it are all collected.
                    eachDevRootFSI = eachDev._connectionFSI.GetDeviceRootFSI();
                    if (eachDevRootFSI == devRootFSI)
                        mountDevs.Add(eachDev);
                }
            }

            // The matches are unmounted outside the lock from a separate list. CbFsUnmount calls
            // RemoveMount, which takes the same lock and removes from _allMounts, and that would
            // upset an enumeration of the registry itself.
            foreach (IEMountDevice mountDev in mountDevs)
            {
                mountDev.Unmount();
            }
            IEAutoMountItem.UnsetDevice(devRootFSI);
        }


        /// <summary>
        /// Copies the registry and empties it under the lock, then unmounts each copy outside the
        /// lock. Because the list is already empty, the RemoveMount call from each later
        /// CbFsUnmount finds nothing to remove. Entries that were not mounted are simply dropped,
        /// since Unmount returns early for them.
        /// </summary>
        public static void UnmountAll()
        {
            List<IEMountDevice> allMounts = new List<IEMountDevice>();
            lock (_allMounts)
            {
                allMounts.AddRange(_allMounts);
                _allMounts.Clear();
            }

            foreach (IEMountDevice devMount in allMounts)
            {
                devMount.Unmount();
            }
        }

        /// <summary>
        /// Runs on the worker thread started by HandleAutoMounting. It stops when the auto-mount
        /// setting is off or when an unregistered app has used up the free quota, and otherwise
        /// hands the walk over the device tree to InvokeOnActiveOrNow.
        /// </summary>
        static private void HandleAutoMountingThreadStart()
        {
            if (!Properties.Settings.Default.DoAutomounting)
                return;

            if (!RegistrationManager.AppIsRegistered &&
                IEMountDevice.FreeModeBytesUsed >= FreeModeMaxBytes)
            {
                return;
            }

            IEMainWindow.InvokeOnActiveOrNow(
                true,
                delegate()
                {
                    IEDeviceRootFSI devRootFSI;
                    IEDevicePathFSI devPathFSI;

                    // Only top-level children of type Device that are iOS-type devices are
                    // considered. Each of them supplies the saved auto-mount items found by its
                    // deviceID.
                    foreach (IEFileSystemItem fsi in IEFileSystemItem.Root.Children)
                    {
                        if (fsi.FSIType == FSItemType.Device)
                        {
                            devRootFSI = (IEDeviceRootFSI)fsi;
                            if (devRootFSI.IsIOSTypeDevice)
                            {
                                //   for each item we should automount on this device
                                foreach (IEFileSystemItem automountFSI in IEAutoMountItem.FindAllFSIsForDevice(devRootFSI.Device.deviceID))
                                {
                                    try
                                    {
                                        // These node types are mounted only when their children
                                        // are already loaded. Otherwise a load is started and the
                                        // item is not mounted during this pass.
                                        if (automountFSI.FSIType == FSItemType.MediaRoot ||
                                            automountFSI.FSIType == FSItemType.AppAccess ||
                                            automountFSI.FSIType == FSItemType.DeviceBackupExplorer
                                            )
                                        {
                                            //   if we already have the items under the automount fsi, we can mount it right away...
                                            //   otherwise let's go ahead and initialize the load
                                            if (automountFSI._childrenAreLoaded == IEFSIChildrenLoadingStatus.Loaded)
                                            {
                                                IEMountDevice.MountFSI(automountFSI);
                                            }
                                            else
                                            {
                                                automountFSI.LoadChildrenIfNeeded();
                                            }
                                        }
                                        else if (automountFSI.FSIType == FSItemType.DevicePath)
                                        {
                                            // The cast is not checked for null, so it relies on
                                            // items of type DevicePath always being
                                            // IEDevicePathFSI.
                                            devPathFSI = automountFSI as IEDevicePathFSI;
                                            // Ordinary device paths go straight to MountFSI, which
                                            // loads their children itself through GetMount.
                                            if (!devPathFSI.isAppDirectoryRoot)
                                            {
                                                IEMountDevice.MountFSI(automountFSI);
                                            }
                                            else
                                            {
                                                //   hm, girlfriend, this is gonna be a long one.  once upon a time, there was this directory
                                                //   designated by the owners of this app as the Apps node (which contains apps as children).
                                                //   an automount fsi of the app directory file system item was created.  now, in a bold move
                                                //   of obvious stupidity, we discovered that the apps directory was no longer there.  therefore
                                                //   so as not to crash the world outright with a list index out of bounds exception, we now
                                                //   perform this little trick of testing to see if our parent folder is loaded and if not we force it
                                                //   to load, at which point we attempt to load us to check if anything shows up.
                                                if (devRootFSI.FSIApps._childrenAreLoaded == IEFSIChildrenLoadingStatus.Loaded)
                                                {
                                                    // The Apps parent is loaded, so this node is loaded
                                                    // next. It is mounted only if its status reads
                                                    // Loaded right after the call; otherwise nothing is
                                                    // mounted on this pass.
                                                    automountFSI.LoadChildrenIfNeeded();
                                                    if (automountFSI._childrenAreLoaded == IEFSIChildrenLoadingStatus.Loaded)
                                                    {
                                                        IEMountDevice.MountFSI(automountFSI);
                                                    }

                                                }
                                                else if (devRootFSI.FSIApps._childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded)
                                                {
                                                    // When the Apps parent has not been loaded, only its
                                                    // load is started and this item is skipped. A parent
                                                    // that is still loading matches neither branch, so
                                                    // nothing happens for it.
                                                    devRootFSI.FSIApps.LoadChildrenIfNeeded();
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Any other node type is loaded and then mounted
                                            // without waiting for a status check.
                                            automountFSI.LoadChildrenIfNeeded();
                                            IEMountDevice.MountFSI(automountFSI);
                                        }
                                    }
                                    catch (Exception exc)
                                    {
                                        // A failure, such as Mount finding no free drive letter,
                                        // shows the error text and removes the item from the
                                        // auto-mount list. The next auto-mount pass therefore does
                                        // not try it again.
                                        System.Windows.Forms.MessageBox.Show("Unable to mount directory to file system. Error code: " + exc.ToString());
                                        IEMountDevice.SetAlwaysMount(automountFSI, false);
                                    }
                                }
                            }
                        }
                    }
                }
            );
        }

        /// <summary>
        /// Handles mounting devices that have the automount flag
        /// </summary>
        static public void HandleAutoMounting()
        {
            // Returns as soon as the thread starts. The setting and quota checks, and the walk
            // over devices, happen on that thread and on the main window.
            Thread newThread = new Thread(new ThreadStart(IEMountDevice.HandleAutoMountingThreadStart));
            newThread.Start();
        }


        /// <summary>
        /// Returns false for items with no registry entry and for entries still waiting on the
        /// library's mount callback.
        /// </summary>
        public static bool IsFSIMounted(IEFileSystemItem fsi)
        {
            IEMountDevice device = GetMount(fsi, false);
            return (device != null) && device._isMounted;
        }


        /// <summary>
        /// True from the start of a Mount or Unmount until the matching library callback fires.
        /// </summary>
        public static bool IsFSIWaitingOnMount(IEFileSystemItem fsi)
        {
            IEMountDevice device = GetMount(fsi, false);
            return (device != null) && device._isWaiting;
        }


        /// <summary>
        /// Adds the item to, or removes it from, the auto-mount records that
        /// HandleAutoMountingThreadStart reads through IEAutoMountItem.
        /// </summary>
        public static void SetAlwaysMount(IEFileSystemItem fsi, bool alwaysMount)
        {
            if (alwaysMount)
            {
                IEAutoMountItem.AddItem(fsi);
            }
            else
            {
                IEAutoMountItem.RemoveItem(fsi);
            }
        }


        /// <summary>
        /// True exactly when an auto-mount record exists for the item.
        /// </summary>
        public static bool GetAlwaysMount(IEFileSystemItem fsi)
        {
            return (IEAutoMountItem.FindItemWithFSI(fsi) != null);
        }


        public static List<IEFileSystemItem> GetAutomountFSIs()
        {
            List<IEFileSystemItem> fsiList = new List<IEFileSystemItem>();

            return (fsiList);
        }


        /// <summary>
        /// Counts every registry entry. Entries are created by GetMount before the drive is
        /// mounted, so items that are waiting, or whose mount attempt failed, are included until
        /// CbFsUnmount or UnmountAll removes them.
        /// </summary>
        public static bool AtLeastOneFSIIsMounted()
        {
            return (IEMountDevice._allMounts.Count > 0);
        }


        /// <summary>
        /// The flag is cleared before the key is set. Both callers hold the _allMounts lock, so
        /// this runs once, before the constructor builds the first callback object.
        /// </summary>
        static private void FirstRun()
        {
            _isFirstRun = false;
            string key = "YOUR_CBFS_REGISTRATION_KEY";
            CallbackFS.CallbackFileSystem.SetRegistrationKey(key);
        }


        /// <summary>
        /// Returns the device mount item for the given fsi;  If none exist yet, we probably want
        /// to create a new one, so if createIfNotFound is set to true, we will create a new item.
        /// </summary>
        static private IEMountDevice GetMount(IEFileSystemItem fsi, bool createIfNotFound)
        {
            // Holds null unless a match is found or one is created.
            IEMountDevice deviceToReturn = null;

            //   added to avoid the issue of mounting items that are in the process of loading, which causes an unhandled exc later
            fsi.LoadChildrenIfNeeded();
            
            // The search and the insert happen under one lock, so two threads cannot both create
            // an entry for the same item.
            lock (IEMountDevice._allMounts)
            {
                if (IEMountDevice._isFirstRun)
                    FirstRun();

                foreach (IEMountDevice device in IEMountDevice._allMounts)
                {
                    // Matching is by reference. Only the first match is returned, which is also
                    // the only one, because new entries are added only after a search under the
                    // same lock has failed.
                    if (device._connectionFSI == fsi)
                    {
                        deviceToReturn = device;
                        break;
                    }
                }
                if (deviceToReturn == null)
                {
                    if (createIfNotFound)
                    {
                        deviceToReturn = new IEMountDevice(fsi);
                        IEMountDevice._allMounts.Add(deviceToReturn);
                    }
                }
            }

            return (deviceToReturn);
        }


        /// <summary>
        /// Called from CbFsUnmount. It does nothing when the entry is already gone, for example
        /// after UnmountAll has emptied the registry.
        /// </summary>
        static private void RemoveMount(IEFileSystemItem fsi)
        {
            lock (IEMountDevice._allMounts)
            {
                IEMountDevice deviceToRemove = null;
                foreach (IEMountDevice device in IEMountDevice._allMounts)
                {
                    if (device._connectionFSI == fsi)
                    {
                        deviceToRemove = device;
                        break;
                    }
                }
                if (deviceToRemove != null)
                {
                    IEMountDevice._allMounts.Remove(deviceToRemove);
                }
            }
        }


        #endregion
        ////////////////////////////////////////////////////////////////////////////////////////////////////



        ////////////////////////////////////////////////////////////////////////////////////////////////////
        #region Instance Methods


        const bool PrintFuncNames = false;


        /// <summary>
        /// Only GetMount calls this, while holding the _allMounts lock, which keeps the static
        /// counter increment and read below from interleaving between threads.
        /// </summary>
        private IEMountDevice(IEFileSystemItem fsi)
        {
            //   the following 2 lines are to easily track every mount and unmount as separate instantiated objects
            //   that are then easily shown when debugging the callback functions in this file
            _currentMountNumber++;
            _mountNumber = _currentMountNumber;

            // Set Connection FSI
            _connectionFSI = fsi;

            // Setup File System & Define Callbacks
            _cbfs = new CallbackFS.CallbackFileSystem();
            //   we set this to 1 to make sure that we are only working with one file at a time.  unfortunately the larger
            //   we get the more fsi->device communication errors occur which go unchecked, causing invalid data to be transfered
            //   at times.  For example, we can let file transaction compete and bang away at each other or they can 
            //   just line up and go, go, go, one by one.  In those cases the second behavior definitely makes life better.
            _cbfs.ThreadPoolSize = 1;
            
            // Every handler below runs on the library's threads rather than the UI thread. With
            // the pool size set to 1 they run one at a time, and most of them also lock this
            // instance.
            _cbfs.OnMount                 = new CallbackFS.CbFsMountEvent(CbFsMount);
            _cbfs.OnUnmount               = new CallbackFS.CbFsUnmountEvent(CbFsUnmount);
            _cbfs.OnGetVolumeSize         = new CallbackFS.CbFsGetVolumeSizeEvent(CbFsGetVolumeSize);
            _cbfs.OnGetVolumeLabel        = new CallbackFS.CbFsGetVolumeLabelEvent(CbFsGetVolumeLabel);
            _cbfs.OnSetVolumeLabel        = new CallbackFS.CbFsSetVolumeLabelEvent(CbFsSetVolumeLabel);
            _cbfs.OnGetVolumeId           = new CallbackFS.CbFsGetVolumeIdEvent(CbFsGetVolumeId);
            _cbfs.OnOpenVolume            = new CallbackFS.CbFsOpenVolumeEvent(CbFsOpenVolume);
            _cbfs.OnCloseVolume           = new CallbackFS.CbFsCloseVolumeEvent(CbFsCloseVolume);
            _cbfs.OnCreateFile            = new CallbackFS.CbFsCreateFileEvent(CbFsCreateFile);
            _cbfs.OnOpenFile              = new CallbackFS.CbFsOpenFileEvent(CbFsOpenFile);
            _cbfs.OnCloseFile             = new CallbackFS.CbFsCloseFileEvent(CbFsCloseFile);
            _cbfs.OnGetFileInfo           = new CallbackFS.CbFsGetFileInfoEvent(CbFsGetFileInfo);
            _cbfs.OnEnumerateDirectory    = new CallbackFS.CbFsEnumerateDirectoryEvent(CbFsEnumerateDirectory);
            _cbfs.OnCloseEnumeration      = new CallbackFS.CbFsCloseEnumerationEvent(CbFsCloseEnumeration);
            _cbfs.OnSetAllocationSize     = new CallbackFS.CbFsSetAllocationSizeEvent(CbFsSetAllocationSize);
            _cbfs.OnSetEndOfFile          = new CallbackFS.CbFsSetEndOfFileEvent(CbFsSetEndOfFile);
            _cbfs.OnSetFileAttributes     = new CallbackFS.CbFsSetFileAttributesEvent(CbFsSetFileAttributes);
            _cbfs.OnCanFileBeDeleted      = new CallbackFS.CbFsCanFileBeDeletedEvent(CbFsCanFileBeDeleted);
            _cbfs.OnDeleteFile            = new CallbackFS.CbFsDeleteFileEvent(CbFsDeleteFile);
            _cbfs.OnRenameOrMoveFile      = new CallbackFS.CbFsRenameOrMoveFileEvent(CbFsRenameOrMoveFile);
            _cbfs.OnReadFile              = new CallbackFS.CbFsReadFileEvent(CbFsReadFile);
            _cbfs.OnWriteFile             = new CallbackFS.CbFsWriteFileEvent(CbFsWriteFile);
            _cbfs.OnIsDirectoryEmpty      = new CallbackFS.CbFsIsDirectoryEmptyEvent(CbFsIsDirectoryEmpty);
            _cbfs.OnStorageEjected        = new CallbackFS.CbFsStorageEjectedEvent(CbFsOnEjectStorage);


        }


        /// <summary>
        /// Sets the waiting flag before the drive-letter search, so any other Mount or MountFSI
        /// call made until the library reports back returns early.
        /// </summary>
        private void Mount(string mountPoint = null)
        {
            if (_isMounted || _isWaiting)
                return;
            _isWaiting = true;

            // find a suitable drive letter if one is not given
            if (mountPoint == null)
            { 
                // The letters E through Z are scanned in order, and the first one that is not the
                // root of any existing drive is used. For example, with C:, D: and E: present, the
                // mount goes to "F:".
                DriveInfo[] dInfo = DriveInfo.GetDrives();
                for (char driveLetter = 'E'; driveLetter <= 'Z'; driveLetter++)
                {
                    string mountPointToTest = String.Format("{0}:", driveLetter);
                    bool useThisDriveLetter = true;
                    foreach (DriveInfo di in dInfo)
                    {
                        // Compares the upper-cased first character of each drive root, so a root
                        // reported as "e:\" still blocks E.
                        if (di.RootDirectory.ToString().ToUpper()[0] == driveLetter)
                        {
                            useThisDriveLetter = false;
                            break;
                        }
                    }
                    if (useThisDriveLetter)
                    {
                        mountPoint = mountPointToTest;
                        break;
                    }
                }
            }

            // if there was no drive letter available error out
            if (mountPoint == null)
            {
                // The message names the device owning the connected item, looked up through its
                // device root.
                IEDeviceRootFSI devRootFSI = this._connectionFSI.GetDeviceRootFSI();
                throw (new Exception(String.Format("Cannot mount device {0}, no available drive letter", devRootFSI.Device.deviceName)));
            }

            // otherwise, let's go to town and mount that sucker
            try
            {
                // The storage is created, the mount point is added, and then the media is mounted,
                // in that order. _mountDrivePath is stored first so that CbFsMount can open the
                // new drive.
                _cbfs.CreateStorage();
                _mountDrivePath = mountPoint;
                _cbfs.AddMountingPoint(mountPoint);
                _cbfs.MountMedia(0);
            }
            catch (Exception exc)
            {
                // On failure the waiting flag is cleared so a later MountFSI can try again.
                // _isMounted stays false because CbFsMount never ran.
                _isWaiting = false;
                if (!App.IsSilentMode)
                    System.Windows.Forms.MessageBox.Show("Unable to Mount Disk:  " + exc.ToString());
            }
        }

        private void CheckIfUnmountWorked()
        {
        }

        /// <summary>
        /// Only a mounted instance that is not mid-transition proceeds. DeleteStorage starts the
        /// removal, and the flags are reset later by CbFsUnmount.
        /// </summary>
        private void Unmount()
        {
            if (!_isMounted)
                return;
            if (_isWaiting)
                return;

            _isWaiting = true;
            try
            {
                _cbfs.DeleteStorage(true);
            }
            catch (Exception exc)
            {
                Console.Out.WriteLine("Unmount() unhandled exception: {0}", exc);
            }
        }

        /// <summary>
        /// Fired by the library once the media is mounted. It switches to the mounted state, then
        /// opens the drive in a window, but only when a main window exists and the app is not
        /// silent.
        /// </summary>
        private void CbFsMount(Object sender)
        {
            _isWaiting = false;
            _isMounted = true;

            if (IEMainWindow.ActiveWindow != null && !App.IsSilentMode)
            {
                Utilities.MPUtilities.OpenInWindowsExplorer(_mountDrivePath);
            }
        }


        /// <summary>
        /// Fired once the storage is gone. Dropping the registry entry means the next MountFSI for
        /// this item builds a fresh instance with a new mount number.
        /// </summary>
        private void CbFsUnmount(Object sender)
        {
            _isWaiting = false;
            _isMounted = false;

            RemoveMount(_connectionFSI); 
        }


        /// <summary>
        /// Both outputs stay 0 when the connected item has no device root. Otherwise the device's
        /// byte capacities are divided by the library's sector size, and integer division drops any
        /// partial sector. For example, with a 512-byte sector, 1,000,000 free bytes gives 1,953
        /// free sectors.
        /// </summary>
        private void CbFsGetVolumeSize(object sender, ref long TotalNumberOfSectors, ref long NumberOfFreeSectors)
        {
            TotalNumberOfSectors = 0;
            NumberOfFreeSectors = 0;

            lock (this)
            {
                IEDeviceRootFSI devRootFSI = this._connectionFSI.GetDeviceRootFSI();
                if (devRootFSI != null)
                {
                    long numFreeBytes = devRootFSI.Device.getFreeDeviceCapacity();
                    long numTotalBytes = (long)devRootFSI.Device.getTotalDeviceCapacity();

                    NumberOfFreeSectors = numFreeBytes / (long)_cbfs.SectorSize;
                    TotalNumberOfSectors = numTotalBytes / (long)_cbfs.SectorSize;
                }
            }
        }


        /// <summary>
        /// Builds the label under the instance lock. When no device root is found, VolumeLabel is
        /// left exactly as the library passed it in.
        /// </summary>
        private void CbFsGetVolumeLabel(Object sender, ref string VolumeLabel)
        {
            lock (this)
            {
                IEDeviceRootFSI devRootFSI = this._connectionFSI.GetDeviceRootFSI();
                if (devRootFSI != null)
                {

                    // Determine Volume Label
                    string tempDeviceNameBasedIdent = "iExplorer Mounted Drive";
                    // Mounting the device root itself uses the device name alone, cut to 31
                    // characters.
                    if (devRootFSI == _connectionFSI)
                    {
                        tempDeviceNameBasedIdent = devRootFSI.Device.deviceName;
                        if (tempDeviceNameBasedIdent.Length > 31)
                            tempDeviceNameBasedIdent = tempDeviceNameBasedIdent.Remove(31);
                    }
                    else
                    {
                        string devName      = devRootFSI.Device.deviceName;
                        string fsiDispName  = _connectionFSI.DisplayName;
                        tempDeviceNameBasedIdent = String.Format("{0} - {1}", devName, fsiDispName);
                        // For a sub-item the label is "device - item". If that exceeds 31
                        // characters, each part is cut to 14, giving at most 14 + 3 + 14 = 31. For
                        // example, "Office Tablet Device" with "Camera Roll Photos" makes 41
                        // characters, which becomes "Office Tablet  - Camera Roll Ph".
                        if (tempDeviceNameBasedIdent.Length > 31)
                        {
                            if (devName.Length > 14)
                                devName = devName.Remove(14);
                            if (fsiDispName.Length > 14)
                                fsiDispName = fsiDispName.Remove(14);
                            tempDeviceNameBasedIdent = String.Format("{0} - {1}", devName, fsiDispName);
                        }
                    }


                    // Clean up Volume Label
                    string volumeLabel = "";
                    int tempDeviceNameBasedIdentLength = tempDeviceNameBasedIdent.Length;
                    char curChar;
                    bool accepted;
                    // Rebuilds the label one character at a time, so the result has the same
                    // length as the source. ASCII letters, digits and the punctuation listed below
                    // are kept, and everything else, such as ':' or any non-ASCII letter, becomes
                    // '_'. For example, "My:Phone" becomes "My_Phone".
                    for (int i = 0; i < tempDeviceNameBasedIdentLength; i++)
                    {
                        curChar = tempDeviceNameBasedIdent[i];
                        accepted = false;
                        if (curChar >= 'A' && curChar <= 'Z')
                            accepted = true;
                        else if (curChar >= 'a' && curChar <= 'z')
                            accepted = true;
                        else if (curChar >= '0' && curChar <= '9')
                            accepted = true;
                        else
                            switch (curChar)
                            {
                                case ' ':
                                case '-':
                                case '_':
                                case '&':
                                case '\'':
                                case '!':
                                case '+':
                                case ',':
                                case '.':
                                case '?':
                                case '@':
                                    accepted = true;
                                    break;
                            }

                        if (accepted)
                            volumeLabel += curChar;
                        else
                            volumeLabel += '_';
                    }


                    // return the finished volume label
                    VolumeLabel = volumeLabel;
                }
            }
        }


        /// <summary>
        /// Finds the closed item by path. For device paths it tells the device to close the file
        /// and then refreshes the item's path info, so later size and date queries see the result
        /// of any writes. Other item types need no action.
        /// </summary>
        private void CbFsCloseFile(Object sender, CallbackFS.CbFsFileInfo FileInfo, IntPtr FileHandleContext)
        {
            // The library passes backslash paths, but items are looked up by forward-slash paths,
            // so the separators are converted before every lookup.
            string fileName = FileInfo.FileName.Replace('\\', '/');

            lock (this)
            {
                IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(fileName);
                if (fsi != null && fsi.FSIType == FSItemType.DevicePath) {
                    IEDevicePathFSI devPathFSI = (IEDevicePathFSI)fsi;
                    devPathFSI.Device.CloseFile(devPathFSI.FullPath, devPathFSI.Service);
                    devPathFSI.RefreshPathInfo();
                }
            }
        }


        private void CbFsSetVolumeLabel(object sender, string VolumeLabel)
        {
        }


        /// <summary>
        /// Every mount reports this same fixed volume ID.
        /// </summary>
        private void CbFsGetVolumeId(Object sender, ref uint VolumeID)
        {
            VolumeID = 0x12345678;
        }


        private void CbFsOpenVolume(Object sender)
        {
        }


        private void CbFsCloseVolume(Object sender)
        {
        }


        /// <summary>
        /// Derives Windows attributes from the item. A directory gets Directory in place of Normal,
        /// plus ReadOnly when it does not accept drops, which gives 0x10 or 0x11. A file gets
        /// Normal, plus ReadOnly when its parent does not accept drops, which gives 0x80 or 0x81.
        /// Files therefore need a non-null ParentNode.
        /// </summary>
        private uint FSIFileAttributes(IEFileSystemItem fsi)
        {
            // start with normal attribute and go from there
            uint fileAttrs = FileAttributeNormal;

            // directories
            if (fsi.IsDirectory)
            {
                fileAttrs = FileAttributeDirectory;

                // if this fsi can't accept drops, then make it read only
                if (!fsi.AcceptsDrop)
                {
                    fileAttrs |= FileAttributeReadOnly;
                }
            }
            // non directories - i.e. files
            else
            {
                // if the containing device tells us that this thing can't
                // accept any drops, then as expected, make it Read-Only
                if (! fsi.ParentNode.AcceptsDrop)
                {
                    fileAttrs |= FileAttributeReadOnly;
                }
            }

            return (fileAttrs);
        }


        /// <summary>
        /// A create takes effect only when the connected item itself is a device path that accepts
        /// drops. The directory bit in the requested attributes decides whether CreatePaths makes a
        /// folder or a file at the full relative path. Connected items of other types get a zero
        /// context, and a device path that refuses drops leaves the context as the library passed
        /// it.
        /// </summary>
        private void CbFsCreateFile(object sender, string FileName, uint DesiredAccess, uint FileAttributes, uint ShareMode, ref IntPtr FileHandleContext)
        {
            string fileName = FileName.Replace('\\', '/');

            lock (this)
            {
                if (this._connectionFSI.FSIType == FSItemType.DevicePath)
                {
                    // if the fsi is a device path, it might be a device folder, in which case it can accept drops
                    IEDevicePathFSI devPathFsi = (IEDevicePathFSI)this._connectionFSI;

                    // if this fsi accepts drops, then let's add this path to the stack, we don't have to create children yet
                    // because they will be getting created as the copy process goes forward
                    if (devPathFsi.AcceptsDrop)
                    {
                        // determine if it is a directory by the file attributes, if it is a dir, then pass that onto the create
                        // call which will a) create the dir in the stack if it is a dir, or b) create the file in the stack
                        bool isDir = (FileAttributes & FileAttributeDirectory) != 0;
                        
                        devPathFsi.CreatePaths(fileName, isDir);

                        // the FileHandleContext sets user specific flags for the file in question when the mount program is talking back to our
                        // program, we can set anything we want, normally we would set something to correspond with a list of some data structures
                        // or a struct object that the program could dig through, however for our purposes I think we can just set the mount number
                        // for reference and put breakpoints in here to see the opens/closes and etc
                        FileHandleContext = new IntPtr(_mountNumber);
                    }
                }
                else
                {
                    FileHandleContext = IntPtr.Zero;
                }
            }
        }


        /// <summary>
        /// Opens keep no per-file state. Whatever the access mode, the handle context ends up as
        /// this mount's number, the same as for created files.
        /// </summary>
        private void CbFsOpenFile(Object sender, string FileName, uint DesiredAccess, uint ShareMode, ref IntPtr FileHandleContext)
        {
            string fileName = FileName.Replace('\\', '/');


            lock (this)
            {
                if (DesiredAccess == 0x00000001) // this is a READ request
                {
                    IEDevicePathFSI devPathFSI = (IEDevicePathFSI)this._connectionFSI.FindMountableDecendantWithPath(FileName);
                    if (devPathFSI != null && !devPathFSI.IsDirectory && devPathFSI.CachedFilePathIsLoaded)
                    {
                    }
                }
                else // from the spec on these values: DesiredAccess specifies what can be done with opened file. To determine whether file is opened to read only, check whether DesiredAccess contains FILE_WRITE_DATA or FILE_APPEND_DATA against zero.
                {
                        // This is not a file open read
                }
            }

            // the FileHandleContext sets user specific flags for the file in question when the mount program is talking back to our
            // program, we can set anything we want, normally we would set something to correspond with a list of some data structures
            // or a struct object that the program could dig through, however for our purposes I think we can just set the mount number
            // for reference and put breakpoints in here to see the opens/closes and etc
            FileHandleContext = new IntPtr(_mountNumber);
        }


        /// <summary>
        /// FileExists starts true and turns false only when the path resolves to no item. Device
        /// paths are refreshed first so the size and date are current. Missing lengths and dates
        /// become 0 and DateTime.MinValue, and creation and access times are always MinValue.
        /// </summary>
        private void CbFsGetFileInfo(Object sender, string FileName, ref bool FileExists, ref DateTime CreationTime, ref DateTime LastAccessTime, ref DateTime LastWriteTime, ref Int64 EndOfFile, ref Int64 AllocationSize, ref CallbackFS.CBFS_LARGE_INTEGER FileId, ref uint FileAttributes, ref string LongFileName, ref UInt16 LongFileNameLength)
        {
            string fileName = FileName.Replace('\\', '/');
            lock (this)
            {
                FileExists = true;
                IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(fileName);
                if (fsi == null)
                {
                    FileExists = false;
                    return;
                }

                if (fsi.FSIType == FSItemType.DevicePath)
                {
                    IEDevicePathFSI devPathFSI = fsi as IEDevicePathFSI;
                    devPathFSI.RefreshPathInfo();                    
                }

                ulong? tempFileLength = fsi.FileLength;
                if (tempFileLength != null)
                {
                    // The allocation size is reported equal to the file length, so no separate
                    // allocation is tracked.
                    AllocationSize = EndOfFile = (long)((ulong)tempFileLength);
                }
                else
                {
                    AllocationSize = EndOfFile = 0;
                }
                
                CreationTime = DateTime.MinValue;
                LastAccessTime = DateTime.MinValue;

                DateTime? tempDateMod = fsi.DateModified;
                if (tempDateMod != null)
                {
                    LastWriteTime = ((DateTime)(tempDateMod));
                }
                else
                {
                    LastWriteTime = DateTime.MinValue;
                }



                // The requested name is echoed back in its original backslash form, and attributes
                // come from the same FSIFileAttributes rule that directory listings use.
                LongFileName = FileName;
                FileAttributes = this.FSIFileAttributes(fsi);
            }
        }


        /// <summary>
        /// The library calls this once per entry, passing back EnumerationContext each time. The
        /// context holds a GCHandle to a DirectoryEnumerationContext, which keeps the listing's
        /// position alive between calls.
        /// </summary>
        private void CbFsEnumerateDirectory(Object sender, CallbackFS.CbFsFileInfo DirectoryInfo, ref IntPtr EnumerationContext, string Mask, int Index, bool Restart, ref bool FileFound, ref string FileName, ref UInt16 FileNameLength, ref string ShortFileName, ref byte ShortFileNameLength, ref DateTime CreationTime, ref DateTime LastAccessTime, ref DateTime LastWriteTime, ref Int64 EndOfFile, ref Int64 AllocationSize, ref CallbackFS.CBFS_LARGE_INTEGER FileId, ref uint FileAttributes)
        {
            lock (this)
            {
                // A restart releases the existing handle and zeroes the context, so the code below
                // builds a new context that reads the directory and mask again from the first
                // child.
                if (Restart && EnumerationContext != IntPtr.Zero)
                {
                    GCHandle handle = GCHandle.FromIntPtr(EnumerationContext);
                    if (handle.IsAllocated)
                    {
                        GCHandle explicitHandle = GCHandle.FromIntPtr(EnumerationContext);
                        explicitHandle.Free();
                    }
                    EnumerationContext = IntPtr.Zero;
                }

                DirectoryEnumerationContext dirContext = null;
                // On the first call the directory is looked up by path. A null result is still
                // wrapped, and GetNextFileInfo then reports no entries.
                if (EnumerationContext.Equals(IntPtr.Zero))
                {
                    string directoryName = DirectoryInfo.FileName.Replace('\\', '/');
                    IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(directoryName);
                    dirContext = new DirectoryEnumerationContext(fsi, Mask);

                    GCHandle handle = GCHandle.Alloc(dirContext); // Keep the context object alive behind a handle
                    EnumerationContext = GCHandle.ToIntPtr(handle); // Convert the handle to a pointer we can pass around
                }
                else
                {
                    GCHandle handle = GCHandle.FromIntPtr(EnumerationContext); // Convert the pointer back to the handle of the context object
                    dirContext = (DirectoryEnumerationContext)handle.Target;
                }

                FileFound = false;
                IEFileSystemItem enumFSI = null;
                // One call advances the listing by at most one entry that matches the mask.
                FileFound = dirContext.GetNextFileInfo(out enumFSI);
                if (FileFound)
                {
                    // The entry name is the child's MountedRelativePath. Convert.ToUInt16 throws
                    // for a name longer than 65,535 characters.
                    FileName = enumFSI.MountedRelativePath;
                    FileNameLength = Convert.ToUInt16(enumFSI.MountedRelativePath.Length);
                    CreationTime = DateTime.MinValue;
                    LastAccessTime = DateTime.MinValue;

                    DateTime? tempLastWriteTime = enumFSI.DateModified;
                    if (tempLastWriteTime != null)
                        LastWriteTime = (DateTime)(tempLastWriteTime);
                    else
                        LastWriteTime = DateTime.MinValue;

                    // Directories always report size 0, even when FileLength has a value.
                    ulong? tempFileLength = (enumFSI.IsDirectory) ? null : enumFSI.FileLength; 
                    if (tempFileLength != null)
                    {
                        EndOfFile = (long)((ulong)enumFSI.FileLength);
                    }
                    else
                    {
                        EndOfFile = 0;
                    }
                    AllocationSize = EndOfFile;
                    // Every entry reports file ID 0.
                    FileId.QuadPart = 0;
                    FileAttributes = this.FSIFileAttributes(enumFSI);
                }
                else
                {
                    // When the entries run out, the handle is freed here and the context zeroed.
                    // The next call with this context then starts a new listing instead of
                    // resolving a freed handle.
                    GCHandle handle = GCHandle.FromIntPtr(EnumerationContext); // Convert the pointer back to the handle of the context object
                    if (handle.IsAllocated)
                        GCHandle.FromIntPtr(EnumerationContext).Free();
                    EnumerationContext = IntPtr.Zero;
                }
            }

            return;
        }


        private void CbFsCloseEnumeration(Object sender, CallbackFS.CbFsFileInfo DirectoryInfo, IntPtr EnumerationContext)
        {
        }


        private void CbFsSetAllocationSize(Object sender, CallbackFS.CbFsFileInfo FileInfo, IntPtr FileHandleContext, Int64 AllocationSize)
        {
        }


        private void CbFsSetEndOfFile(Object sender, CallbackFS.CbFsFileInfo FileInfo, IntPtr FileHandleContext, Int64 EndOfFile)
        {
            string fileName = FileInfo.FileName.Replace('\\', '/');

            lock (this)
            {
            }
        }


        private void CbFsSetFileAttributes(Object sender, CallbackFS.CbFsFileInfo FileInfo, IntPtr FileHandleContext, DateTime CreationTime, DateTime LastAccessTime, DateTime LastWriteTime, uint Attributes)
        {
            string fileName = FileInfo.FileName.Replace('\\', '/');

            lock (this)
            {
                IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(fileName);
            }
        }


        /// <summary>
        /// Deletion is allowed exactly when the resolved item reports CanBeRemoved. Paths that
        /// resolve to no item report false.
        /// </summary>
        private void CbFsCanFileBeDeleted(Object sender, CallbackFS.CbFsFileInfo FileInfo, ref bool CanBeDeleted)
        {
            string fileName = FileInfo.FileName.Replace('\\', '/');
            lock (this)
            {
                IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(fileName);
                if (fsi != null)
                {
                    CanBeDeleted = fsi.CanBeRemoved;
                }
                else
                {
                    CanBeDeleted = false;
                }
            }
        }

        /// <summary>
        /// Removes the item from its parent node first. Only when both the item and its parent are
        /// device paths is the device also told to delete it, recursively for directories, after
        /// which the parent's children are refreshed. Other removable items leave the tree without
        /// any device call.
        /// </summary>
        private void CbFsDeleteFile(Object sender, CallbackFS.CbFsFileInfo FileInfo)
        {
            string fileName = FileInfo.FileName.Replace('\\', '/');


            lock (this)
            {
                IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(fileName);
                if (fsi != null)
                {
                    if (fsi.CanBeRemoved)
                    {
                        IEFileSystemItem parentFSI = fsi.ParentNode;
                        parentFSI.RemoveChildNode(fsi);
                        

                        if (fsi.FSIType == FSItemType.DevicePath)
                        {
                            IEDevicePathFSI devPathFSI = (IEDevicePathFSI)fsi;
                            IEFileSystemItem eachParent = devPathFSI.ParentNode;
                            if (eachParent.FSIType == FSItemType.DevicePath)
                            {
                                if (devPathFSI.IsDirectory)
                                {
                                devPathFSI.Device.DeleteDirectory(devPathFSI.FullPath, true, devPathFSI.Service, false);
                                }
                                else
                                {
                                    devPathFSI.Device.DeleteFile(devPathFSI.FullPath, devPathFSI.Service, false);
                                }
                                eachParent.RefreshChildren();
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Splits both paths into directory and name while still in backslash form. Only items that
        /// can be renamed or should move are considered. An item allowed to move but not to rename
        /// does nothing when the directory stays the same.
        /// </summary>
        private void CbFsRenameOrMoveFile(Object sender, CallbackFS.CbFsFileInfo FileInfo, string NewFileName)
        {
            string orgDir       = System.IO.Path.GetDirectoryName(FileInfo.FileName);
            string newDir      = System.IO.Path.GetDirectoryName(NewFileName);
            string orgName      = System.IO.Path.GetFileName(FileInfo.FileName);
            string newName      = System.IO.Path.GetFileName(NewFileName);

            string origDir      = orgDir.Replace('\\', '/');
            string destDir      = newDir.Replace('\\', '/');


            lock (this)
            {
                IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(FileInfo.FileName.Replace('\\', '/'));
                if (fsi != null)
                {
                    if (fsi.CanBeRenamed || fsi.ShouldMove)
                    {
                        // The directory comparison is an exact, case-sensitive string match. For
                        // example, "\DCIM\a.jpg" to "\DCIM\b.jpg" is a rename to "b.jpg", while
                        // "\DCIM\a.jpg" to "\Other\a.jpg" is treated as a move into "/Other".
                        if (orgDir == newDir)
                        {
                            if (fsi.CanBeRenamed)
                            {
                                fsi.RenameWithRelativePath(System.IO.Path.GetFileName(newName));
                            }
                        }
                        else
                        {
                            // Moves apply only when the item and the resolved destination folder
                            // are both device paths. Any other pairing, or a destination that does
                            // not resolve, leaves everything unchanged.
                            if (fsi.FSIType == FSItemType.DevicePath)
                            {
                                // Lets find the directory we are moving to
                                IEFileSystemItem destFSI = this._connectionFSI.FindMountableDecendantWithPath(destDir);
                                if (destFSI != null && destFSI.FSIType == FSItemType.DevicePath)
                                {
                                    IEDevicePathFSI srcPathFSI = (IEDevicePathFSI)fsi;
                                    IEDevicePathFSI destPathFSI = (IEDevicePathFSI)destFSI;
                                    srcPathFSI.MoveToParent(destPathFSI);
                                }
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Set once by InitialSetupIfNeeded. All the transfer-cap fields below are read and written
        /// under the _maxTransferEasyLockString lock, apart from the unlocked first checks.
        /// </summary>
        private static bool _transferCapHasInitialized = false;
        /// <summary>
        /// True when the app was unregistered at setup. CountBytesAndAllow can later turn it off,
        /// but never back on.
        /// </summary>
        private static bool _transferCapIsFreeMode = false;
        /// <summary>
        /// The running total of bytes read and written while unregistered, seeded from the saved
        /// setting.
        /// </summary>
        private static UInt64 _numberBytesTransferred = 0ul;
        /// <summary>
        /// The total as of the last save, used to save only about once per megabyte of traffic.
        /// </summary>
        private static UInt64 _lastSavedNumBytesTransferred = 0ul;
        /// <summary>
        /// 150 × 1,048,576 bytes, the same 150 MB quoted in MountFSI's message.
        /// </summary>
        private static UInt64 _maxBytesAllowed = 157286400ul;
        /// <summary>
        /// Makes the unmount-and-register step happen once per process.
        /// </summary>
        private static bool _hasShownOverLimitRegWindow = false;
        /// <summary>
        /// Used only as the lock object for the transfer-cap fields.
        /// </summary>
        private static string _maxTransferEasyLockString = "Just a string so I can use the easy lock(){} cuz the rest of the data are not pointer types";


        /// <summary>
        /// Double-checked setup. Registered apps are marked as not counting, and unregistered ones
        /// load the saved total so the quota carries over between runs.
        /// </summary>
        private static void InitialSetupIfNeeded()
        {
            // no need to lock if it's already initialized
            if (!_transferCapHasInitialized)
            {
                lock (_maxTransferEasyLockString)
                {
                    // second check if in wait queue
                    if (!_transferCapHasInitialized)
                    {
                        if (IERegistrationManager.RegistrationStatus == IERegistrationManager.IERegistrationStatus.IsRegistered)
                        {
                            _transferCapIsFreeMode      = false;
                        }
                        else
                        {
                            _transferCapIsFreeMode      = true;
                            _numberBytesTransferred     = Properties.Settings.Default.DiskMountFreeModeByteCount;
                        }
                        _transferCapHasInitialized      = true;
                    }
                }   // end lock
            }   // end if to check if need to lock
        }   // end method InitialSetupIfNeeded


        /// <summary>
        /// Called by every read and write before data moves. Registration is rechecked on each
        /// call, so registering mid-session stops counting for good. At or past the cap the request
        /// is refused without being added.
        /// </summary>
        private static bool CountBytesAndAllow(UInt64 numBytes)
        {
            bool allow      = true;
            InitialSetupIfNeeded();

            if (_transferCapIsFreeMode)
            {
                lock (_maxTransferEasyLockString)
                {
                    if (IERegistrationManager.RegistrationStatus == IERegistrationManager.IERegistrationStatus.IsRegistered)
                    {
                        _transferCapIsFreeMode  = false;
                    }
                    else
                    {
                        if (_numberBytesTransferred >= _maxBytesAllowed)
                        {
                            allow   = false;
                        }
                        else
                        {
                            // The request is added before the cap test, so the request that
                            // reaches the cap is counted and also refused. For example, a total of
                            // 157,250,000 plus 65,536 gives 157,315,536, which is over
                            // 157,286,400, so it returns false.
                            _numberBytesTransferred     += numBytes;
                            // The total is saved once it passes the last saved value by more than
                            // 1,048,576. For example, after a save at 10,000,000 the next save
                            // happens when the total first goes above 11,048,576.
                            if (_numberBytesTransferred > (_lastSavedNumBytesTransferred + 1048576ul))
                            {
                                Properties.Settings.Default.DiskMountFreeModeByteCount       = _numberBytesTransferred;
                                Properties.Settings.Default.Save();
                                _lastSavedNumBytesTransferred = _numberBytesTransferred;
                            }

                            // The demo dialog is updated with the new total on every counted
                            // request.
                            iExplorer.Disk_Mounting.IEDiskMountDemoModeDialog.UpdateTotalMBsUsedInSharedInstance(_numberBytesTransferred);

                            if (_numberBytesTransferred >= _maxBytesAllowed)
                            {
                                allow   = false;
                            }
                        }
                    }
                }   // end lock
            }   // end if we are still in free mode

            return allow;
        }   // end method CountBytesAndAllow


        public static UInt64 FreeModeMaxBytes
        {
            get {return _maxBytesAllowed;}
        }


        /// <summary>
        /// Runs the lazy setup first, so the saved total is loaded before the first read. When the
        /// app was registered at setup the value stays 0.
        /// </summary>
        public static UInt64 FreeModeBytesUsed
        {
            get
            {
                InitialSetupIfNeeded();
                UInt64 returned     = 0;
                lock (_maxTransferEasyLockString)
                {
                    returned        = _numberBytesTransferred;
                }
                return returned;
            }
        }


        /// <summary>
        /// Runs on the main window's dispatcher. The second check under the lock ensures only the
        /// first call unmounts everything and shows the registration window, which is skipped in
        /// silent mode. Every call then closes the demo dialog.
        /// </summary>
        private static void _UnmountAndReg()
        {
            bool doIt       = false;
            if (!_hasShownOverLimitRegWindow)
            {
                lock (_maxTransferEasyLockString)
                {
                    if (!_hasShownOverLimitRegWindow)
                    {
                        doIt    = true;
                        _hasShownOverLimitRegWindow = true;
                    }
                }
            }

            if (doIt)
            {
                IEMountDevice.UnmountAll();

                if (!App.IsSilentMode)
                    IERegisterWindowDialog.Show();
            }

            // make sure the dialog closes
            Disk_Mounting.IEDiskMountDemoModeDialog diagInst = iExplorer.Disk_Mounting.IEDiskMountDemoModeDialog.SharedInstance();
            if (diagInst != null)
                diagInst.CloseThreadSafe();
        }


        /// <summary>
        /// Can be called from file system callback threads, so the unmount and the dialog are
        /// handed to the main window's dispatcher. With no window open, nothing happens. The
        /// flag check here only cuts down repeat posts; _UnmountAndReg makes the real once-only
        /// decision under the lock.
        /// </summary>
        public static void UnmountAndShowRegDialog()
        {
            // only need to do it once for the app, so let's lock so we dont have multiple-firing
            if (!_hasShownOverLimitRegWindow)
            {
                IEMainWindow win = IEMainWindow.ActiveWindow;

                // When no window is active nothing is posted and the flag stays clear, so a later
                // refused transfer can try again.
                if (win != null)
                {
                    SimpleFuncDelegate delBod   = new SimpleFuncDelegate(_UnmountAndReg);
                    // BeginInvoke queues the work and returns at once, so the file system thread
                    // that was refused does not wait on the UI.
                    win.Dispatcher.BeginInvoke(delBod, null);
                }
            }
        }


        /// <summary>
        /// The requested size, not the size actually read, is counted. A refused request returns 0
        /// bytes and posts the unmount. Otherwise the item's bytes from Position are copied to the
        /// start of Buffer, and BytesRead is set to however many came back, or stays 0 when the
        /// path resolves to no item.
        /// </summary>
        private void CbFsReadFile(CallbackFS.CallbackFileSystem sender, CallbackFS.CbFsFileInfo FileInfo, IntPtr FileHandleContext, Int64 Position, byte[] Buffer, int BytesToRead, ref int BytesRead)
        {
            string fileName = FileInfo.FileName.Replace('\\', '/');
            BytesRead       = 0;

            if (!CountBytesAndAllow((ulong)(BytesToRead)))
            {
                IEMountDevice.UnmountAndShowRegDialog();
                return;
            }
            
            lock (this)
            {
                IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(fileName);
                if (fsi != null)
                {
                    byte[] bytes    = fsi.ReadBytes(Position, BytesToRead);
                    bytes.CopyTo(Buffer, 0);
                    BytesRead       = bytes.Length;
                }
            }
        }


        /// <summary>
        /// Gated by the same counter as reads. The whole Buffer is passed to the item's WriteBytes
        /// at Position, and BytesWritten reports its return value. It stays 0 when the item is not
        /// found or the quota is refused.
        /// </summary>
        private void CbFsWriteFile(Object sender, CallbackFS.CbFsFileInfo FileInfo, IntPtr FileHandleContext, Int64 Position, byte[] Buffer, int BytesToWrite, ref int BytesWritten)
        {
            string fileName = FileInfo.FileName.Replace('\\', '/');

            BytesWritten    = 0;
            
            if (!CountBytesAndAllow((ulong)(BytesToWrite)))
            {
                IEMountDevice.UnmountAndShowRegDialog();
                return;
            }

            lock (this)
            {
                IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(fileName);
                if (fsi != null)
                {
                    BytesWritten = fsi.WriteBytes(Position, Buffer);
                }
            }
            Console.Out.WriteLine("     bytes written: {0}", BytesWritten);
        }


        /// <summary>
        /// Missing paths and items that are not directories report empty. A directory is empty when
        /// it has no mounted children.
        /// </summary>
        private void CbFsIsDirectoryEmpty(Object Sender, string FileName, ref Boolean IsEmpty)
        {
            // default is they are empty
            IsEmpty = true;

            string fileName = FileName.Replace('\\', '/');
            lock (this)
            {
                IEFileSystemItem fsi = this._connectionFSI.FindMountableDecendantWithPath(fileName);
                if (fsi != null)
                {
                    if (fsi.IsDirectory)
                    {
                        IsEmpty = (!fsi.MountedChildren.Any());
                    }
                }
            }
        }

        private void CbFsOnEjectStorage(object Sender)
        {
        }


        #endregion
        ////////////////////////////////////////////////////////////////////////////////////////////////////


        ////////////////////////////////////////////////////////////////////////////////////////////////////
        #region Directory Enumeration Context


        private class DirectoryEnumerationContext
        {
            /// <summary>
            /// The directory being listed. It may be null when the path did not resolve.
            /// </summary>
            IEFileSystemItem _parentFSI;
            /// <summary>
            /// The index of the next child to examine, carried across the library's per-entry
            /// calls.
            /// </summary>
            int _currentIndex;
            /// <summary>
            /// Stored lower-cased, or as "" when none is given. Both "" and "*" mean every child
            /// matches.
            /// </summary>
            string _mask;


            /// <summary>
            /// Returns false for a missing or non-directory parent, or once the index passes the
            /// last child. Otherwise it advances past non-matching children, comparing lower-cased
            /// names with the mask. For example, with children a.jpg, b.txt and c.jpg and the mask
            /// "*.jpg", calls return a.jpg, then c.jpg, then false.
            /// </summary>
            public  bool GetNextFileInfo(out IEFileSystemItem fsi)
            {
                fsi = null;
                if (_parentFSI == null)
                    return false;
                if (!_parentFSI.IsDirectory)
                    return false;
                bool found = false;

                bool matchFailed = _parentFSI.MountedRelativePath == "Blah";

                // MountedChildren is counted and indexed again at each step, so the listing reads
                // the children as they are at the time of each call.
                if (_currentIndex < _parentFSI.MountedChildren.Count())
                {
                    // When the loop runs out of children, the last child is checked against the
                    // mask again after the loop and dropped if it does not match.
                    do
                    {
                        fsi = _parentFSI.MountedChildren.ElementAt(_currentIndex);
                        _currentIndex++;
                    }
                    while (_mask != null && _mask.Length > 0 && _mask != "*" && !MPUtilities.CompareWildcard(fsi.MountedRelativePath.ToLower(), _mask) && _currentIndex < _parentFSI.MountedChildren.Count());

                    if (_mask != null && _mask.Length > 0 && _mask != "*" && !MPUtilities.CompareWildcard(fsi.MountedRelativePath.ToLower(), _mask))
                        fsi = null;
                    if (fsi == null)
                    {
                        Console.WriteLine("Could not find item");
                    }
                    found = (fsi != null);
                }

                return found;
            }


            /// <summary>
            /// Lower-casing the mask here pairs with the lower-cased names in GetNextFileInfo,
            /// which makes matching case-insensitive. A null item gets no refresh.
            /// </summary>
            public DirectoryEnumerationContext(IEFileSystemItem fsi, string mask)
            {
                _parentFSI          = fsi;
                if (mask != null)
                    _mask               = mask.ToLower();
                else
                    _mask               = "";
                _currentIndex       = 0;
                if (fsi == null)
                    return;
                bool refreshNeeded  = false;

                // The children are refreshed when they have never been refreshed or were last
                // refreshed 7 or more seconds ago. For example, 5 seconds ago means no refresh,
                // while 7 seconds means a refresh. The refresh goes through InvokeOnActiveOrNow,
                // and any exception is only written to the console.
                DateTime? checkTime = fsi.LastRefreshChildrenDate;
                if (checkTime == null)
                {
                    refreshNeeded   = true;
                }
                else
                {
                    TimeSpan span   = DateTime.Now - checkTime.Value;
                    if (span.TotalSeconds >= 7.0)
                    {
                        refreshNeeded   = true;
                    }
                }


                if (refreshNeeded)
                {
                    IEMainWindow.InvokeOnActiveOrNow(true,
                        delegate()
                        {
                            try
                            {
                                fsi.RefreshChildren();
                            }
                            catch (Exception exc)
                            {
                                Console.Out.WriteLine("Exception: {0}", exc);
                            }
                        }
                    );
                }
            }
        }


        #endregion
        ////////////////////////////////////////////////////////////////////////////////////////////////////
        #region Simple Delegate


        private delegate void SimpleFuncDelegate();


        #endregion
        ////////////////////////////////////////////////////////////////////////////////////////////////////
    }   // end class IEMountDevice
}   // end namespace iExplorer
