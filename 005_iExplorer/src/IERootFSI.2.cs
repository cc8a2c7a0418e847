/*
 * Keeps the single top-level node of the navigation tree and the static methods that add and
 * remove device nodes under it. The shared instance is created lazily under a lock. Its
 * constructor adds a backups node and, when a setting allows, a local-drive node. Device nodes are
 * inserted at index 0, so they come before those nodes. Navbars are refreshed after drive-based
 * additions and after every removal.
 */
using System;
using System.Collections.Generic;
using IDeviceLibrary;
using Selmelin;

namespace iExplorer
{
    internal class IERootFSI : IEFileSystemItem
    {
        private static IERootFSI _sharedInstance = null;
        private static object _locker = new object();

        /// <summary>
        /// The lock ensures that concurrent first calls create only one instance.
        /// </summary>
        public static IERootFSI SharedInstance
        {
            get
            {
                lock (_locker)
                {

                    if (_sharedInstance == null)
                    {
                        _sharedInstance = new IERootFSI();
                    }
                    return _sharedInstance;
                }
            }
        }

        /// <summary>
        /// The local-drive node is created before the children are cleared but added after the
        /// backups node, so the order is backups first, then the local drive.
        /// </summary>
        internal IERootFSI()
            : base(null, FSItemType.Root, null, "iExplorer", true)
        {
            IELocalRootFSI localRootFSI = null;
            if (Properties.Settings.Default.ShowLocalDriveInNavBar)
            {
                localRootFSI =
                    new IELocalRootFSI(this);
            }

            ClearChildren_ThreadSafe();

            IEBackupAccessFSI backupsLocalFSI =
                new IEBackupAccessFSI(this);

            AddChildNode_ThreadSafe(backupsLocalFSI);
            if (Properties.Settings.Default.ShowLocalDriveInNavBar)
            {
                AddChildNode_ThreadSafe(localRootFSI);
            }
        }

        #region static methods

        internal override bool CanBeRemoved
        {
            get { return false; }
        }

        #endregion


        #region Statics

        internal override bool IsTopMostType()
        {
            return true;
        }
        
        /// <summary>
        /// Returns all the items in the sidebar that are devices
        /// </summary>
        public static List<IEDeviceRootFSI> AllDeviceItems
        {
            // Copies the device nodes into a new list while holding the children lock, so later
            // additions and removals don't change the returned list.
            get
            {
                List<IEDeviceRootFSI> retList = new List<IEDeviceRootFSI>();

                lock (SharedInstance.Children)
                {
                    foreach (IEFileSystemItem fsi in SharedInstance.Children)
                    {
                        if (fsi.FSIType == FSItemType.Device)
                            retList.Add((IEDeviceRootFSI)fsi);
                    }
                }

                return retList;
            }
        }

        /// <summary>
        /// Builds a drive-based device node inside a status block, inserts it first among the
        /// root's children under the lock, and refreshes every navbar.
        /// </summary>
        public static IEDeviceRootFSI AddDeviceItem(System.IO.DriveInfo di)
        {
            IEDeviceRootFSI fsiDevice = null;

            MPStatusManager.SimpleStatusBlock(String.Format("Loading Device..."),
                                                     () =>
                                                     {
                                                         fsiDevice =
                                                             new IEDeviceRootFSI(di);
                                                         lock (SharedInstance.Children)
                                                         {
                                                             SharedInstance._children.Insert(0, fsiDevice);
                                                         }
                                                         IENavbar.RefreshAllInstances();
                                                     });

            return fsiDevice;
        }

        /// <summary>
        /// Unlike the drive-based overload, construction and insertion run through
        /// InvokeOnActiveOrNow instead of the children lock, and no navbar refresh is issued here.
        /// </summary>
        public static IEDeviceRootFSI AddDeviceItem(IDeviceLibrary.IDIDevice device)
        {
            IEDeviceRootFSI fsiDevice = null;

            MPStatusManager.SimpleStatusBlock(String.Format("Loading {0}...", device.deviceName),
                                                     () =>
                                                     {
                                                         IEMainWindow.InvokeOnActiveOrNow(true, () =>
                                                         {
                                                             fsiDevice =
                                                                 new IEDeviceRootFSI(SharedInstance, device);
                                                             SharedInstance._children.Insert(0, fsiDevice);
                                                         });
                                                     });

            return fsiDevice;
        }

        /// <summary>
        /// Does nothing when no device node has that drive name. A null name throws inside the
        /// lookup.
        /// </summary>
        public static void RemoveDeviceWithDriveName(String dName)
        {
            IEDeviceRootFSI fsiDevice = IEDeviceRootFSI.GetDeviceRootWithDriveName(dName);
            if (fsiDevice != null)
            {
                RemoveDeviceRootFSI(fsiDevice);
            }
        }

        public static void RemoveDeviceRootFSI(IEDeviceRootFSI devRootFSI)
        {
            SharedInstance.RemoveChildNode_ThreadSafe(devRootFSI);
            IENavbar.RefreshAllInstances();
        }

        #endregion

        public override Boolean IsReadOnly()
        {
            return true;
        }

        /// <summary>
        /// The root's children change only through the static add and remove methods, so a refresh
        /// leaves them unchanged.
        /// </summary>
        public override void RefreshChildren()
        {
            // don't do anything
       }


    }
}
