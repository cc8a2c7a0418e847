using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using iExplorer.Utilities;
using iExplorer.File_System_Item.DragAndDrop;
using Standard = System.IO;
using BriviTor;
using Microsoft.Win32;
using System.IO;

namespace iExplorer.File_System_Item.App_Access
{
    /// <summary>
    /// File System Item representing access to an application on the device via a service. Cannot be renamed or deleted.
    /// </summary>
    public class IEDeviceAppDirectoryFSI : IEDevicePathFSI
    {
        private static BitmapImage FallbackIconImage;

        /// <summary>
        /// Runs once per type to build a fallback icon shared by every app entry. OnLoad caching
        /// reads the whole image during EndInit, so nothing stays open afterwards. Only
        /// DecodePixelWidth is set, so the image decodes 256 px wide and keeps its aspect ratio.
        /// </summary>
        static IEDeviceAppDirectoryFSI()
        {
            string iconPath = @"/Images/Custom Folder Images/AppIcon.png";
            Uri iconUri = new Uri(string.Concat("pack://application:,,,/iExplorer;component", iconPath));
            FallbackIconImage = new BitmapImage();
            FallbackIconImage.BeginInit();
            FallbackIconImage.CacheOption = BitmapCacheOption.OnLoad;
            FallbackIconImage.UriSource = iconUri;
            FallbackIconImage.CreateOptions |= BitmapCreateOptions.IgnoreColorProfile;
            FallbackIconImage.DecodePixelWidth = 256;
            FallbackIconImage.EndInit();
        }

        public AppAccessType AccessType { get; private set; }

        public IEDeviceAppDirectoryFSI(IEFileSystemItem parentFSI, IDeviceLibrary.IDPathInfo pathInfo, string dispName,
            AppAccessType accessType)
            : base(parentFSI, pathInfo, dispName) => AccessType = accessType;

        /// <summary>
        /// The app's values (name, user or system app, file sharing) as the device reports them.
        /// </summary>
        public IDeviceLibrary.DeviceAppData AppData { get; }

        public IEDeviceAppDirectoryFSI(IEFileSystemItem parentFSI, IDeviceLibrary.IDPathInfo pathInfo, string dispName,
            AppAccessType accessType, IDeviceLibrary.DeviceAppData appData)
            : this(parentFSI, pathInfo, dispName, accessType) => AppData = appData;


        /// <summary>
        /// Returns path to the icon if we've already downloaded an icon.
        /// </summary>
        public override string SpecialIconPath
        {
            get { return Device.AppImageCachedPath(Service); }
        }

        /// <summary>
        /// Loads the special icon.
        /// FSI property SpecialIconStatus will be updated after this method executes.
        /// </summary>
        public override void CreateThumbnail()
        {
            // Only the cache lookup runs here. Its result is dropped, and the status becomes
            // Loaded whether or not a cached icon exists.
            Device.AppImageCachedPath(Service);
            _specialIconStatus = IESpecialIconStatus.Loaded;
        }

        public override bool IsTopMostType => true;

        public override bool CanBeRenamed => false;

        public override bool CanBeRemoved => false;

        public override IESpecialIconStatus SpecialIconStatus
        {
            get { return _specialIconStatus; }
            set { base.SpecialIconStatus = value; }
        }


        /// <summary>
        /// The entry is browsable only when some access is available. With AppAccessType.None it is
        /// treated as a file.
        /// </summary>
        public override bool IsDirectory => AccessType != AppAccessType.None;

        /// <summary>
        /// Gets the fallback icon, should this item fail to produce a more specific icon for some reason.
        /// </summary>
        public override BitmapImage FallbackIcon => FallbackIconImage;

        /// <summary>
        /// Browsable entries report no length (null, not zero).
        /// </summary>
        public override ulong? FileLength => IsDirectory ? (ulong?)null : base.FileLength;

        /// <summary>
        /// Open a stream to the file for reading. Returns null if the operation fails.
        /// </summary>
        public override ReadableIStream OpenIStreamForRead() => IsDirectory ? null : base.OpenIStreamForRead();

        /// <summary>
        /// The service identifier itself serves as the mounted relative path.
        /// </summary>
        public override string MountedRelativePath => Service;
    }
}
