/*
 * Presents one photo or video in an album, described by a GenericAsset record from the Photos
 * database. Its bytes live in two other items that the parent album's DBReader finds by
 * Asset.Path. FSIRef is the full file, FSIRefThumbnail is the thumbnail, and each is looked up
 * once through Cache. Dates, kind and resolution come from the asset record. Reads, writes, copies
 * and streams go to FSIRef, while images and icon states prefer the thumbnail, then the full file,
 * then the base item. The first read of DisplayImage subscribes to both referenced items so their
 * property changes are re-raised on this item.
 */
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Properties;
using MahApps.Metro.IconPacks;
using static iExplorer.File_System_Item.Photos.PhotosTables;
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Media;

namespace iExplorer.File_System_Item.Photos.FSIs
{
    public class AssetFSI : FileSystemItem
    {

        #region Properties

        public Bitmap _bitmapThumbnail;
        /// <summary>
        /// Guards ListenToFSIRefsToPropertyChanges so that handlers are attached at most once per
        /// instance.
        /// </summary>
        private bool _isListeningToFSIRefs;

        public AlbumFSI ParentAlbum
        {
            // Throws InvalidCastException if ParentNode is not an AlbumFSI.
            get { return (AlbumFSI)ParentNode; }
        }

        public GenericAsset Asset { get; }
        public CloudMaster CloudAsset { get; }

        #endregion

        /// <summary>
        /// One photo or video of an album, named by its file name on the device.
        /// </summary>
        public AssetFSI(AlbumFSI parent, GenericAsset asset, CloudMaster cloudAsset)
            : base(parent: parent, itemType: FSItemType.Photo, displayName: asset.FileName)
        {
            Asset = asset;
            CloudAsset = cloudAsset;
        }




        /// <summary>
        /// <para>Maps property change events raised by the FSIs referenced by this object (i.e.,
        /// those held in FSIRef and FSIRefThumbnail) to property change events raised on this object.</para>
        /// 
        /// </summary>
        private void FSIRef_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            OnPropertyChanged(e.PropertyName);
        }

        public FileSystemItem FSIRef
        {
            get {
                const string cacheKey = "iExplorer.File_System_Item.Photos.FSIs.AssetFSI.FSIRef";
                FileSystemItem cacheValue;
                if (Cache.Contains(cacheKey))
                    cacheValue = Cache.Retrieve<FileSystemItem>(cacheKey);
                else
                {
                    // A null result leaves the asset unavailable (see IsAvailable), and members
                    // that forward without a check then cannot be used.
                    cacheValue = ParentAlbum.DBReader.FindAssetFSI(Asset.Path);
                    Cache.Store(cacheKey, cacheValue);
                }
                return cacheValue;
            }
        }
        public FileSystemItem FSIRefThumbnail
        {
            get
            {
                const string cacheKey = "iExplorer.File_System_Item.Photos.FSIs.AssetFSI.FSIRefThumbnail";
                FileSystemItem cacheValue;
                if (Cache.Contains(cacheKey))
                    cacheValue = Cache.Retrieve<FileSystemItem>(cacheKey);
                else
                {
                    // Same lookup pattern as FSIRef, but it asks the album's DBReader for the
                    // thumbnail file instead.
                    cacheValue = ParentAlbum.DBReader.FindThumbnailFSI(Asset.Path);
                    Cache.Store(cacheKey, cacheValue);
                }
                return cacheValue;
            }
        }

        #region General Display

        public override string TypeString
        {
            get { return Asset.AssetKind.ToString(); }
        }

        public override string MountedRelativePath
        {
            // On the mounted disk, the asset is listed under its display name instead of the
            // referenced file's path.
            get { return DisplayName; }
        }

        public bool IsCloudAsset
        {
            get { return CloudAsset != null; }
        }

        public override string DisplayName
        {
            get { return _displayName; }
        }

        public override DateTime? DateModified
        {
            get { return Asset.ZMODIFICATIONDATE; }
        }
        public DateTime? DateAdded
        {
            get { return Asset.ZDATECREATED; }
        }

        public override ulong? FileLength
        {
            get { return FSIRef?.FileLength; }
        }

        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get { return IECenterAreaViewMode.Explorer; }
        }

        public override bool IsAvailable
        {
            // Availability depends only on whether the full file was found. CanCopy and
            // PreviewDetail_Location follow from it.
            get { return FSIRef != null; }
        }

        public override bool CanCopy
        {
            get { return IsAvailable; }
        }

        public override bool CachedFilePathIsLoaded
        {
            get
            {
                return FSIRef?.CachedFilePathIsLoaded ?? false;
            }
        }

        public override string CachedFilePath
        {
            get
            {
                return FSIRef?.CachedFilePath;
            }
        }

        #endregion

        #region Miscellaneous

        public override byte[] ReadBytes(long dataOffset, int dataLength, bool autoclose = true)
        {
            // There is no null check, so callers must see IsAvailable as true first.
            return FSIRef.ReadBytes(dataOffset, dataLength, autoclose);
        }

        public override int WriteBytes(long dataOffset, byte[] buffer, bool autoclose = true)
        {
            return FSIRef.WriteBytes(dataOffset, buffer, autoclose);
        }

        /// <summary>
        /// The referenced file copies itself (a device file's reads come in whole buffers, so a copy
        /// chunked through ReadBytes above would not find its end).
        /// </summary>
        public override void CopyFileToPath(string path, System.Threading.CancellationToken cancelToken)
        {
            // There is no null check, so IsAvailable must be true before copying.
            FSIRef.CopyFileToPath(path, cancelToken);
        }

        public string ResolutionString
        {
            get
            {
                // Both dimensions must be present and positive. For example, width 4032 and height
                // 3024 give "4032 x 3024", while a zero or missing value gives null.
                if (!Asset.ZHEIGHT.HasValue || Asset.ZHEIGHT <= 0
                    || !Asset.ZWIDTH.HasValue || Asset.ZWIDTH <= 0)
                    return null;
                return $"{Asset.ZWIDTH} x {Asset.ZHEIGHT}";
            }
        }

        public override void CreateThumbnail()
        {
            // The thumbnail is preferred, so the full file is touched only when there is no
            // thumbnail. Nothing happens when neither is found.
            var fsiRef = FSIRefThumbnail ?? FSIRef;
            fsiRef?.CreateThumbnail();
        }

        public override void WriteStream(Stream stream)
        {

        }

        public override ReadableIStream OpenIStreamForRead()
        {
            // When the app is not registered, the registration dialog is shown and null is
            // returned, so no photo data leaves.
            if (RegistrationManager.AppIsNotRegistered)
            {
                IERegisterWindowDialog.Show(false, "Photo Transfer");
                return null;
            }
            if (FSIRef == null)
                return null;
            // The stream type follows the referenced item's type: device paths stream from the
            // device and local paths from disk. Any other type gives null.
            if (FSIRef.FSIType == FSItemType.DevicePath)
                return new DevicePathIStream(FSIRef as IEDevicePathFSI);
            if (FSIRef.FSIType == FSItemType.LocalPath)
                return new LocalPathIStream(FSIRef as IELocalFSI);
            return null;
        }

        #endregion

        #region Images

        private void ListenToFSIRefsToPropertyChanges()
        {
            if (_isListeningToFSIRefs)
                return;
            // The flag is set before the references are checked. A reference that is null on the
            // first call is therefore not subscribed later.
            _isListeningToFSIRefs = true;
            if (FSIRef != null)
                FSIRef.PropertyChanged += FSIRef_PropertyChanged;
            if (FSIRefThumbnail != null)
                FSIRefThumbnail.PropertyChanged += FSIRef_PropertyChanged;
        }

        public override ImageSource DisplayImage
        {
            get
            {
                ListenToFSIRefsToPropertyChanges();
                // Reading the image also starts forwarding of the referenced items' change events,
                // so a thumbnail that finishes loading later updates this item.
                return FSIRefThumbnail?.DisplayImage ?? FSIRef?.DisplayImage ?? base.DisplayImage;
            }
        }

        public override ImageSource SpecialImage
        {
            get
            {
                return FSIRefThumbnail?.SpecialImage ?? FSIRef?.SpecialImage ?? base.SpecialImage;
            }
        }

        public override string SpecialIconPath
        {
            get
            {
                return FSIRefThumbnail?.SpecialIconPath ?? FSIRef?.SpecialIconPath ?? base.SpecialIconPath;
            }
        }

        public override Bitmap SpecialIcon
        {
            get
            {
                // No overlay is shown when a thumbnail exists. Otherwise cloud assets get the
                // cloud icon and videos the QuickTime icon.
                if (FSIRefThumbnail != null)
                    return null;
                if (IsCloudAsset)
                    return Resources.cloud_photo;
                if (Asset.AssetKind == GenericAsset.Kind.Video)
                    return Resources.quicktime_icon;
                return null;
            }
        }

        public override bool HandlesContextMenu_ExportToDestination
        {
            get { return true; }
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get
            {
                return FSIRefThumbnail?.SpecialIconStatus ?? FSIRef?.SpecialIconStatus ?? base.SpecialIconStatus;
            }
        }

        public override bool NeedsLoadForPreview
        {
            get
            {
                // A load is needed unless both the thumbnail and the full file are cached. A
                // missing thumbnail counts as not loaded, because null?.CachedFilePathIsLoaded is
                // null, which is not true.
                if (FSIRefThumbnail?.CachedFilePathIsLoaded != true
                    || FSIRef?.CachedFilePathIsLoaded != true)
                    return true;
                return base.NeedsLoadForPreview;
            }
        }

        public override string _CacheFile()
        {
            // Caches the thumbnail if one exists, otherwise the full file. It blocks on that task
            // and returns its result, or null when neither item exists.
            var thumbTask = FSIRefThumbnail?.CacheFile() ?? FSIRef?.CacheFile();
            thumbTask?.Wait();
            return thumbTask?.Result;
        }

        #endregion

        #region Preview Pane

        public override string PreviewDetail_Location
        {
            get
            {
                if(!IsAvailable)
                    return IsCloudAsset ? "iCloud (photo not available)" : "(not available)";
                return FSIRef.PreviewDetail_Location;
            }
        }

        public override string PreviewDetail_ServiceString
        {
            // Null when the full file was not found.
            get { return FSIRef?.PreviewDetail_ServiceString; }
        }

        public override string FileType
        {
            get
            {
                return FSIRef?.FileType;
            }
        }

        #endregion
    }
}
