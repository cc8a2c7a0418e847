/*
 * Builds the navigation-tree node for one attached device and fills it with a fixed set of
 * sub-nodes. One constructor handles a device mounted as a drive and adds Media, Media Library and
 * Photos nodes. The other handles a device reached through the device library and adds an optional
 * jailbroken Root plus Media, Apps, Backup, Media Library, Photos, Books and Bookmarks. Each
 * sub-node is built inside a status block, kept in a readonly field and then attached as a child.
 * Both constructors then create one database manager and share it with the Media Library and
 * Photos nodes. Which constructor ran decides IsClassicTypeDevice versus IsIOSTypeDevice, and
 * several getters branch on that.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Xml.XPath;
using Selmelin;
using TorriVo;
using IDeviceLibrary;


namespace iExplorer
{
    /// <summary>
    /// Each constructor assigns only one of Device and _driveInfo, and the other stays null.
    /// IsIOSTypeDevice and IsClassicTypeDevice test exactly that.
    /// </summary>
    internal class IEDeviceRootFSI : IEFileSystemItem
    {
        #region Class members

        public readonly IDIDevice Device;
        /// <summary>
        /// Only the drive-based constructor sets this. GetDeviceRootWithDriveName compares its root
        /// directory name against a drive name.
        /// </summary>
        public readonly DriveInfo _driveInfo;

        #endregion

        #region Initialization

        /// <summary>
        /// Builds a root for a device reached as a mounted drive. The node's path is the drive's
        /// root directory, and its display name is fixed to "iPod Classic".
        /// </summary>
        public IEDeviceRootFSI(DriveInfo di)
            : base(Root, FSItemType.Device, di.RootDirectory.FullName, "iPod Classic", true)
        {
            _driveInfo = di;

            // Sub-nodes are built while this node holds the lock on its child collection, so other
            // code that locks the same collection waits until the children are in place.
            lock (this._children)
            {
                ClearChildren_ThreadSafe();

                try
                {
                    // The status block runs the lambda, which assigns a local. The local is copied
                    // into the readonly field afterwards because C# lets a readonly field be
                    // assigned only in the constructor body, not inside a lambda.
                    IEFileSystemItem fsiMedia = null;
                    MPStatusManager.SimpleStatusBlock("Loading Media...", () =>
                                                                         {
                                                                             fsiMedia = new IELocalFSI(this,
                                                                                            di.RootDirectory.FullName, true);
                                                                             // The local node for the drive root is renamed so it
                                                                             // shows as Media instead of the drive's own name.
                                                                             fsiMedia._displayName = "Media";
                                                                         });
                    FSIMedia = fsiMedia;
                    this.AddChildNode_ThreadSafe(FSIMedia);

                    IEFSIMediaRoot fsiMediaLibrary = null;
                    MPStatusManager.SimpleStatusBlock("Loading Media Library...", () =>
                                                                                     {
                                                                                         fsiMediaLibrary = new IEFSIMediaRoot(this);
                                                                                     });
                    FSIMediaLibrary = fsiMediaLibrary;
                    this.AddChildNode_ThreadSafe(FSIMediaLibrary);

                    IEFSIPhotosRoot fsiPhotosRoot = null;
                    MPStatusManager.SimpleStatusBlock("Loading Photos...", () =>
                                                                          {
                                                                              fsiPhotosRoot = new IEFSIPhotosRoot(this);
                                                                          });
                    FSIPhotosRoot = fsiPhotosRoot;
                    this.AddChildNode_ThreadSafe(FSIPhotosRoot);
                }
                catch (Exception e)
                {
                    // If building any sub-node throws, the exception is logged and the remaining
                    // sub-nodes are skipped, so their fields stay null.
                    LogViewer.LogEvent(LogEntryType.Abnormal, String.Format("IEDeviceRootFSI() caught exception: {0}", e.ToString()));
                }
            }
            // One manager is shared by the Media Library and Photos nodes.
            // LoadMediaLibraryDatabases and LoadPhotoDatabases reach it through those nodes, so
            // those two nodes must exist before either load is called.
            DeviceDatabaseManager = new IEDeviceDatabaseManager(this);
            FSIMediaLibrary.DeviceDatabaseManager = DeviceDatabaseManager;
            FSIPhotosRoot.DeviceDatabaseManager = DeviceDatabaseManager;

            // Device roots start expanded in the navigation bar.
            IsExpandedInNavbar = true;
        }

        /// <summary>
        /// Builds a root for a device reached through the device library. The node has no local
        /// path and takes its name from the device.
        /// </summary>
        public IEDeviceRootFSI(IEFileSystemItem parentFSI, IDIDevice device)
            : base(parentFSI, FSItemType.Device, null, device.deviceName, true)
        {
            Device = device;

            {
                ClearChildren_ThreadSafe();
                // Children report Loading until the last line sets Loaded, which happens after
                // every sub-node and the database manager exist.
                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;

                // This list backs MountedChildren. Bookmarks is attached as a child but is never
                // put in this list.
                _mountedChildren = new List<IEFileSystemItem>();

                // The jailbroken root is created only when "/" exists through the com.apple.afc2
                // service. Otherwise FSIJailbreakRoot stays null and IsAFC2Available reports
                // false.
                IEFileSystemItem fsiJailbreakRoot = null;
                MPStatusManager.SimpleStatusBlock("Loading Jailbroken Root...", () =>
                                                                         {
                                                                             IDPathInfo pathInfo = new IDPathInfo(device, "/",
                                                                                                       "com.apple.afc2");
                                                                             if (pathInfo.Exists)
                                                                             {
                                                                                 fsiJailbreakRoot = new IEDevicePathFSI(this,
                                                                                                pathInfo, "Root");
                                                                             }
                                                                         });
                FSIJailbreakRoot = fsiJailbreakRoot;
                if (fsiJailbreakRoot != null)
                {
                    this.AddChildNode_ThreadSafe(FSIJailbreakRoot);
                    _mountedChildren.Add(FSIJailbreakRoot);
                }

                IEFileSystemItem fsiMedia = null;
                    MPStatusManager.SimpleStatusBlock("Loading Media...", () =>
                                                                         {
                                                                             // Unlike the jailbroken root, Media is opened
                                                                             // through the com.apple.afc service and is added
                                                                             // without an existence check.
                                                                             IDPathInfo pathInfo = new IDPathInfo(device, "/",
                                                                                                       "com.apple.afc");
                                                                             fsiMedia = new IEDevicePathFSI(this,
                                                                                            pathInfo, "Media");
                                                                         });
                    FSIMedia = fsiMedia;
                    this.AddChildNode_ThreadSafe(FSIMedia);
                    _mountedChildren.Add(FSIMedia);

                IEDeviceAppAccessFSI fsiApps = null;
                MPStatusManager.SimpleStatusBlock("Loading Apps...", () =>
                                                                        {
                                                                            fsiApps = new IEDeviceAppAccessFSI(this);

                                                                        });
                FSIApps = fsiApps;
                this.AddChildNode_ThreadSafe(FSIApps);
                _mountedChildren.Add(FSIApps);

                IEBackupFSI fsiBackup = null;
                MPStatusManager.SimpleStatusBlock("Loading Backup...",
                                                         () =>
                                                         {
                                                             fsiBackup = new IEBackupFSI(this);
                                                         });
                FSIBackup = fsiBackup;
                this.AddChildNode_ThreadSafe(FSIBackup);
                _mountedChildren.Add(FSIBackup);

                    IEFSIMediaRoot fsiMediaLibrary = null;
                    MPStatusManager.SimpleStatusBlock("Loading Media Library...", () =>
                                                                                     {
                                                                                         fsiMediaLibrary = new IEFSIMediaRoot(this);
                                                                                     });
                    FSIMediaLibrary = fsiMediaLibrary;
                    this.AddChildNode_ThreadSafe(FSIMediaLibrary);
                    _mountedChildren.Add(FSIMediaLibrary);

                    IEFSIPhotosRoot fsiPhotosRoot = null;
                    MPStatusManager.SimpleStatusBlock("Loading Photos...", () =>
                                                                          {
                                                                              fsiPhotosRoot = new IEFSIPhotosRoot(this);
                                                                          });
                    FSIPhotosRoot = fsiPhotosRoot;
                    this.AddChildNode_ThreadSafe(FSIPhotosRoot);
                    _mountedChildren.Add(FSIPhotosRoot);

                    IEBooksAccessFSI fsiBooks = null;
                    MPStatusManager.SimpleStatusBlock("Loading Books...", () =>
                                                                         {
                                                                             fsiBooks = new IEBooksAccessFSI(this);
                                                                         });
                    FSIBooks = fsiBooks;
                    this.AddChildNode_ThreadSafe(FSIBooks);
                    _mountedChildren.Add(FSIBooks);

                    IEFSIBookmarksRoot fsiBookmarks = null;
                    MPStatusManager.SimpleStatusBlock("Loading Bookmarks...",
                                                      () => { fsiBookmarks = new IEFSIBookmarksRoot(this); });
                    // Bookmarks is attached to the tree just after this block, and unlike the
                    // other sub-nodes it stays out of _mountedChildren.
                    FSIBookmarks = fsiBookmarks;
            }

            this.AddChildNode_ThreadSafe(FSIBookmarks);

            DeviceDatabaseManager = new IEDeviceDatabaseManager(this);
            FSIMediaLibrary.DeviceDatabaseManager = DeviceDatabaseManager;
            FSIPhotosRoot.DeviceDatabaseManager = DeviceDatabaseManager;

            IsExpandedInNavbar = true;

            _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
        }

        /// <summary>
        /// True only for a library-attached device whose com.apple.afc2 root existed at
        /// construction. It is always false for drive-mounted devices, because their constructor
        /// never sets FSIJailbreakRoot.
        /// </summary>
        public bool IsAFC2Available
        {
            get { return FSIJailbreakRoot != null; }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Parses through the manager shared at construction. It depends on FSIMediaLibrary and its
        /// manager being non-null.
        /// </summary>
        public void LoadMediaLibraryDatabases()
        {
            FSIMediaLibrary.DeviceDatabaseManager.LoadAndParseMediaLibrary();
        }

        public void LoadPhotoDatabases()
        {
            FSIPhotosRoot.DeviceDatabaseManager.LoadAndParsePhotos();
        }

        /// <summary>
        /// Library-attached devices use the image URI the device supplies. Drive-mounted devices
        /// get a fixed image packaged with the application.
        /// </summary>
        public override String SpecialIconPath
        {
            get
            {
                if (this.IsIOSTypeDevice)
                {
                    return Device.DeviceImageUri.OriginalString;
                }
                return "/iExplorer;component/Images/DeviceOverviewUI/iPodClassic.png";
            }
        }

        /// <summary>
        /// The getter always reports Loaded, so a value passed to the setter never changes what
        /// this property returns.
        /// </summary>
        public override IESpecialIconStatus SpecialIconStatus
        {
            get
            {
                return IESpecialIconStatus.Loaded;
            }
            set
            {
                base.SpecialIconStatus = value;
            }
        }

        /// <summary>
        /// Null for drive-mounted devices, because only the library-based constructor creates the
        /// list.
        /// </summary>
        public override List<IEFileSystemItem> MountedChildren
        {
            get { return _mountedChildren; }
        }

        #endregion


        #region Getters and Setters

        internal override IENavbarIconType NavbarIcon
        {
            get
            {
                if (IsIOSTypeDevice)
                {
                    // ProductType is lowercased and its spaces removed before matching; for
                    // example, a value "iPod Touch" would become "ipodtouch". The checks run in
                    // the order iPad, iPhone, iPod touch. Any other value, and every drive-mounted
                    // device, gets the plain iPod icon.
                    String productType = Device.CopyDeviceValue("ProductType").ToLower().Replace(" ", "");
                    if (productType.Contains("ipad"))
                        return IENavbarIconType.iPad;
                    if (productType.Contains("iphone"))
                        return IENavbarIconType.iPhone;
                    if (productType.Contains("ipodtouch"))
                        return IENavbarIconType.iPodTouch;
                    return IENavbarIconType.iPod;
                }
                return IENavbarIconType.iPod;
            }
        }

        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get { return IECenterAreaViewMode.DeviceOverview; }
        }


        public override Boolean IsReadOnly()
        {
            return true;
        }

        #endregion

        #region Statics

        /// <summary>
        /// Scans the top-level children of the shared root for device nodes whose drive root name
        /// equals dName. It returns the first match, or null when none matches. Library-attached
        /// devices have no drive info, so they never match, and a null dName throws before the scan
        /// begins.
        /// </summary>
        public static IEDeviceRootFSI GetDeviceRootWithDriveName(String dName)
        {
            if (dName == null)
                throw new Exception("Drive info can't be null");
            IEDeviceRootFSI fetchedDevRootFSI = null;
            foreach (IEFileSystemItem fsi in IERootFSI.SharedInstance.Children)
            {
                if (fsi.FSIType == FSItemType.Device)
                {
                    IEDeviceRootFSI anOpenFSI = fsi as IEDeviceRootFSI;
                    if (anOpenFSI._driveInfo != null && dName == anOpenFSI._driveInfo.RootDirectory.Name)
                    {
                        fetchedDevRootFSI = anOpenFSI;
                        break;
                    }
                }
            }
            return fetchedDevRootFSI;
        }

        public Boolean IsClassicTypeDevice
        {
            get
            {
                return _driveInfo != null;
            }
        }

        public Boolean IsIOSTypeDevice
        {
            get
            {
                return Device != null;
            }
        }

        public override Boolean IsMountable
        {
            get { return true; }
        }

        /// <summary>
        /// Gives the name of the control folder on the device, so callers can build paths into it
        /// without checking the device type themselves.
        /// </summary>
        public String ITunesControlDirectoryName
        {
            get
            {
                if (IsIOSTypeDevice)
                    return "iTunes_Control";

                return "iPod_Control";
            }
        }

        #endregion

        internal override Boolean IsDeviceRootNode
        {
            get { return true; }
        }

        #region Device Specific Subfolders

        /// <summary>
        /// Resolved lazily. The first call loads Media's children and takes the first one named
        /// "Documents", or creates that folder under Media if none exists. The result is cached in
        /// _fsiDocuments, so later calls neither rescan nor create the folder again.
        /// </summary>
        public IEDevicePathFSI FSIDocuments
        {
            get
            {
                if (_fsiDocuments == null)
                {
                    FSIMedia.LoadChildrenIfNeeded();
                    foreach (IEDevicePathFSI child in FSIMedia.Children)
                    {
                        if (child.DisplayName == "Documents")
                        {
                            _fsiDocuments = child;
                            break;
                        }
                    }
                    if (_fsiDocuments == null)
                        _fsiDocuments = (IEDevicePathFSI)FSIMedia.AddNewFolderChild("Documents", false);
                }
                return _fsiDocuments;
            }
        }

        #endregion

        #region Vars

        #region FSI Children

        /// <summary>
        /// These fields are readonly, so only the constructors set them. A sub-node that the
        /// running constructor does not build stays null; for example, Apps, Backup, Books and
        /// Bookmarks stay null on drive-mounted devices.
        /// </summary>
        public readonly IEDeviceDatabaseManager DeviceDatabaseManager = null;
        public readonly IEFileSystemItem FSIMedia = null;
        public readonly IEFSIMediaRoot FSIMediaLibrary = null;
        public readonly IEFSIBookmarksRoot FSIBookmarks = null;
        public readonly IEBackupFSI FSIBackup = null;
        public readonly IEDeviceAppAccessFSI FSIApps = null;

        public readonly IEFSIPhotosRoot FSIPhotosRoot = null;
        public readonly IEBooksAccessFSI FSIBooks = null;


        public readonly IEFileSystemItem FSIJailbreakRoot = null;
        #endregion

        /// <summary>
        /// Cache for FSIDocuments. It stays null until that getter first runs.
        /// </summary>
        private IEDevicePathFSI _fsiDocuments = null;
        private List<IEFileSystemItem> _mountedChildren;
 
        #endregion


    }
}
