/*
 * Represents one photo in the photos tree, backed either by a photo-library record
 * (MPPhotoImageInfo, where IsIOS5Photo is true) or by classic photo-database data (PodImageData).
 * Most properties branch on that choice. Record-backed photos forward to the main file item and
 * its thumbnail item, while classic photos read from the database data and its cached file. The
 * Photo setter raises change notices for its dependent properties. Once DisplayImage has been
 * read, change events from the referenced file items are re-raised under the same names on this
 * item.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Media;
using iExplorer.Database_Parsing.Photos;
using iExplorer.File_System_Item;
using iExplorer.Tasks;
using iExplorer.Utilities;
using iExplorer.File_System_Item.DragAndDrop;
using System.Web;

namespace iExplorer
{
    public class IEFSIPhoto : FileSystemItem
    {
        private MPPhotoImageInfo _photo;
        /// <summary>
        /// Filled on the first DisplayName read and returned from then on.
        /// </summary>
        private string _cachedDisplayName;
        /// <summary>
        /// Thumbnail that CreateThumbnail decodes for classic photos.
        /// </summary>
        public Bitmap _bitmapThumbnail;

        public MPPhotoImageInfo Photo
        {
            get { return _photo; }
            set
            {
                // Setting the same record again raises no notices.
                if (Equals(_photo, value)) return;
                _photo = value;
                OnPropertyChanged("IsIOS5Photo");
                OnPropertyChanged("DisplayName");
                OnPropertyChanged("DateModified");
                OnPropertyChanged("DateAdded");
                OnPropertyChanged("FileLength");
                OnPropertyChanged("IsAvailable");
                OnPropertyChanged("CachedFilePathIsLoaded");
                OnPropertyChanged("CachedFilePath");
                OnPropertyChanged("DisplayImage");
                OnPropertyChanged("SpecialImage");
                OnPropertyChanged("SpecialIconPath");
                OnPropertyChanged("SpecialIconStatus");
                OnPropertyChanged("NeedsLoadForPreview");
                OnPropertyChanged("FSIRef");
                OnPropertyChanged("PreviewDetail_Location");
                OnPropertyChanged("PreviewDetail_ServiceString");
                OnPropertyChanged("FSIRefThumbnail");
                OnPropertyChanged("TypeString");
                OnPropertyChanged("ResolutionString");
                OnPropertyChanged("Location");
                OnPropertyChanged("SpecialIcon");
                OnPropertyChanged("Photo");
            }
        }

        public IEFSIPhoto(IEFSIPhotosRoot parentFSI, MPPhotoImageInfo p)
            : base(parentFSI, FSItemType.Photo, true)
        {
            Photo = p;
            var fsiRef = FSIRef;
            var fsiRefThumb = FSIRefThumbnail;
        }

        /// <summary>
        /// Re-raises a referenced item's property name as this item's own, so bindings to matching
        /// properties such as DisplayImage or SpecialIconStatus refresh when the underlying file or
        /// thumbnail changes.
        /// </summary>
        private void FSIRef_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            OnPropertyChanged(e.PropertyName);
        }

        /// <summary>
        /// Set only by the classic constructor; when that constructor is used, Photo stays null and
        /// IsIOS5Photo is false.
        /// </summary>
        public readonly PodImageData _podImageData;
        public IEFSIPhoto(IEFSIPhotosRoot parentFSI, PodImageData pid)
            : base(parentFSI, FSItemType.Photo, true)
        {
            _podImageData = pid;
        }

        /// <summary>
        /// Picks the backing source for most of the members below: true for record-backed photos,
        /// false for classic ones.
        /// </summary>
        public bool IsIOS5Photo { get { return Photo != null; } }

        public FileSystemItem FSIRef   { get { return Photo?.FSIRef; } }
        public FileSystemItem FSIRefThumbnail   { get { return Photo?.ThumbnailFSIRef; } }


        /// <summary>
        /// Derives the type label from the file extension, upper-cased and without the dot, so a
        /// device path ending in ".jpg" gives "JPG". A record with no device path uses its photo
        /// type, "Image" or "Video". Any other photo type leaves the default "Image", which comes
        /// out as "IMAGE".
        /// </summary>
        public override string TypeString
        {
            get
            {
                var path = "Image";
                if (IsIOS5Photo)
                {
                    if (Photo._pathOnDevice != null)
                    {
                        path = Path.GetExtension(Photo._pathOnDevice) ?? "";
                    }
                    else
                    {
                        switch (Photo._photoType)
                        {
                            case MPPhotoType.Photo:
                                return "Image";
                            case MPPhotoType.Video:
                                return "Video";
                        }
                    }
                }
                else
                {
                    // For classic photos the DCIM path wins over the original file name; with
                    // neither, or with no database data at all, the label is "Image".
                    if (_podImageData != null)
                    {
                        if (_podImageData.dcimFilePath != null)
                            path = Path.GetExtension(_podImageData.dcimFilePath);
                        else if (_podImageData.originalFileName() != null)
                            path = Path.GetExtension(_podImageData.originalFileName());
                        else
                            return "Image";
                    }
                    else
                    {
                        return "Image";
                    }
                }

                path = path.ToUpper().TrimStart('.');
                return path;
            }
        }

        public override string MountedRelativePath
        {
            get { return DisplayName; }
        }



        public IEFSIPhotosRoot ParentPhotosRoot
        {
            get { return (IEFSIPhotosRoot) ParentNode; }
        }

        /// <summary>
        /// Compares the _displayName field of sibling photo items, skipping this item itself and
        /// ignoring non-photo siblings. The cast relies on each child typed as Photo being an
        /// IEFSIPhoto.
        /// </summary>
        private bool ParentHasChildWithName(string name)
        {
            foreach (var x in ParentNode.Children)
            {
                if (!ReferenceEquals(x, this) && x.FSIType == FSItemType.Photo && ((IEFSIPhoto) x)._displayName == name)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Adds a counter before the extension until no sibling photo has the name. With "IMG.JPG"
        /// and "IMG (1).JPG" both taken, the loop tries "IMG (1).JPG" with i=1 and returns "IMG
        /// (2).JPG" with i=2.
        /// </summary>
        private string incrementDisplayNameIfUsed(string origName)
        {
            string attempt = origName;
            string ext = Path.GetExtension(origName);
            string noext = Path.GetFileNameWithoutExtension(origName);

            int i = 1;

            ParentNode.ChildWithPath(attempt);
            while (ParentHasChildWithName(attempt))
            {
                attempt = Path.ChangeExtension(noext + " (" + i + ")", ext);
                i++;
            }
            return attempt;
        }

        /// <summary>
        /// Computed once and cached. For record-backed photos the original file name is preferred
        /// over the device path. Each ':' and '/' becomes '\' so that Path.GetFileName keeps only
        /// the last segment, which turns "DCIM/100APPLE/IMG_0001.JPG" into "IMG_0001.JPG". An empty
        /// result falls back to the title, and a null one to "Unnamed Photo".
        /// </summary>
        public override string DisplayName
        {
            get
            {
                if (_cachedDisplayName != null) return _cachedDisplayName;

                if (IsIOS5Photo)
                {
                    string bestName = String.IsNullOrEmpty(Photo.OriginalFileName) ? Photo._pathOnDevice : Photo.OriginalFileName;
                    _cachedDisplayName = Path.GetFileName((bestName ?? "").Replace(":", "\\").Replace("/", "\\"));
                    if (_cachedDisplayName == null || _cachedDisplayName.Length == 0)
                        _cachedDisplayName = Photo._title;
                }
                else
                {
                    // Classic photos prefer the original file name, then the save name.
                    _cachedDisplayName = _podImageData?.originalFileName() ?? _podImageData?.fileSaveName();
                }

                _cachedDisplayName = _cachedDisplayName ?? "Unnamed Photo";
                return _cachedDisplayName;
            }
        }

        /// <summary>
        /// Uses the creation date for record-backed photos and the digitized date for classic ones.
        /// </summary>
        public override DateTime? DateModified
        {
            get
            {
                if (IsIOS5Photo)
                    return Photo?._dateCreated;
                else
                    return _podImageData?.digitaizedDate;
            }
        }
        /// <summary>
        /// Record-backed photos use the same creation date as DateModified, while classic photos
        /// use the original date.
        /// </summary>
        public DateTime? DateAdded
        {
            get { return IsIOS5Photo ? Photo._dateCreated : _podImageData.originalDate; }
        }

        /// <summary>
        /// For record-backed photos the size comes from the main file item and is null when that
        /// item is absent. For classic photos it is the stored original size, or null when that is
        /// unknown.
        /// </summary>
        public override ulong? FileLength
        {
            get
            {
                if (IsIOS5Photo)
                    return Photo.FSIRef?.FileLength;
                else
                {
                    var x = _podImageData?.sizeOfOriginal;
                    
                    return x == null ? null : (ulong?) x.Value;
                }
            }
        }

        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get { return IECenterAreaViewMode.Explorer; }
        }

        /// <summary>
        /// Classic photos always count as available. A record-backed photo is unavailable only when
        /// it is a cloud asset with no file item on the device.
        /// </summary>
        public override bool IsAvailable
        {
            get
            {
                return !IsIOS5Photo || (!Photo.IsCloudAsset || Photo.FSIRef != null);
            }
        }

        public override bool CanCopy
        {
            get { return IsAvailable; }
        }

        /// <summary>
        /// Classic photos report loaded without any check, while record-backed ones report false
        /// when there is no main file item.
        /// </summary>
        public override bool CachedFilePathIsLoaded
        {
            get
            {
                return IsIOS5Photo ? Photo.FSIRef?.CachedFilePathIsLoaded ?? false : true;
            }
        }

        public override string CachedFilePath
        {
            get
            {
                return IsIOS5Photo ? Photo.FSIRef?.CachedFilePath : _podImageData.getCachedFilePath();
            }
        }

        /// <summary>
        /// Only record-backed photos read or write bytes, through the main file item; classic
        /// photos get null from reads and 0 from writes.
        /// </summary>
        public override byte[] ReadBytes(long dataOffset, int dataLength, bool autoclose = true)
        {
            return IsIOS5Photo ? Photo.FSIRef.ReadBytes(dataOffset, dataLength, autoclose) : null;
        }
        public override int WriteBytes(long dataOffset, byte[] buffer, bool autoclose = true)
        {
            return IsIOS5Photo ? Photo.FSIRef.WriteBytes(dataOffset, buffer, autoclose) : 0;
        }

        /// <summary>
        /// Width 4032 and height 3024 give "4032 x 3024". The result is null for classic photos or
        /// when either dimension is not positive.
        /// </summary>
        public string ResolutionString
        {
            get
            {
                return IsIOS5Photo && Photo._height > 0 && Photo._width > 0 ? $"{Photo._width} x {Photo._height}" : null;
            }
        }

        /// <summary>
        /// Matches the unavailable case of IsAvailable: a cloud asset with no device file is
        /// labelled as being in iCloud.
        /// </summary>
        public string Location
        {
            get
            {
                if (IsIOS5Photo && Photo.IsCloudAsset && Photo.FSIRef == null)
                    return "iCloud (photo not on device)";
                else
                    return "Photos";
            }
        }

        /// <summary>
        /// Classic database images larger than this (bytes) get no thumbnail.
        /// </summary>
        private const ulong ThumbnailSizeLimit = 20 * 1024 * 1024;

        /// <summary>
        /// Record-backed photos hand off to the thumbnail item, or to the main file when there is
        /// no thumbnail, and do nothing when both are missing. Classic photos are decoded here
        /// directly, but only under the size limit.
        /// </summary>
        public override void CreateThumbnail()
        {
            if (IsIOS5Photo)
            {
                var fsi = FSIRefThumbnail ?? FSIRef;
                if (fsi == null) return;

                fsi.CreateThumbnail();
            }
            else
            {
                // FileLength is nullable, so an unknown size compares as false and the photo is
                // marked NotAvailable. The limit is 20 MiB, which is 20,971,520 bytes.
                if (FileLength < ThumbnailSizeLimit)
                {
                    _bitmapThumbnail = _podImageData.getImageForImageData(true);
                    SpecialIconStatus = IESpecialIconStatus.Loaded;
                }
                else
                {
                    SpecialIconStatus = IESpecialIconStatus.NotAvailable;
                }
            }
        }

        public override void WriteStream(Stream stream)
        {
        }

        public override ReadableIStream OpenIStreamForRead()
        {
            // While the app is unregistered, this shows the registration dialog and returns null
            // instead of a stream.
            if (RegistrationManager.AppIsNotRegistered)
            {
                IERegisterWindowDialog.Show(false, "Photo Transfer");
                return null;
            }

            // Picks the stream type from the kind of the main file item; any other kind falls
            // through to null.
            if (IsIOS5Photo && Photo.FSIRef != null)
            {
                if (Photo.FSIRef.FSIType == FSItemType.DevicePath)
                    return new DevicePathIStream(Photo.FSIRef as IEDevicePathFSI);
                else if (Photo.FSIRef.FSIType == FSItemType.LocalPath)
                    return new LocalPathIStream(Photo.FSIRef as IELocalFSI);
            }
            else
            {
                // Reached for classic photos and for record-backed ones with no main file item. In
                // the second case CachedFilePath is null, so no stream is returned.
                var path = CachedFilePath;
                return path != null ? new LocalPathIStream(path) : null;
            }
            return null;
        }

        private bool _isListeningToFSIRefs = false;
        /// <summary>
        /// Subscribes on the first DisplayImage read, to whichever of the main and thumbnail items
        /// exist at that moment.
        /// </summary>
        private void ListenToFSIRefsToPropertyChanges()
        {
            // make sure we only add one listener
            if (_isListeningToFSIRefs) return;
            _isListeningToFSIRefs = true;

            if (FSIRef != null)
                FSIRef.PropertyChanged += FSIRef_PropertyChanged;
            if (FSIRefThumbnail != null)
                FSIRefThumbnail.PropertyChanged += FSIRef_PropertyChanged;
        }

        /// <summary>
        /// Prefers the thumbnail's image, then the main file's, then the base image. Reading this
        /// property also starts forwarding change events from those items.
        /// </summary>
        public override ImageSource DisplayImage
        {
            get
            {
                ListenToFSIRefsToPropertyChanges();
                return IsIOS5Photo ? Photo.ThumbnailFSIRef?.DisplayImage ?? Photo.FSIRef?.DisplayImage ?? base.DisplayImage : base.DisplayImage;
            }
        }

        public override ImageSource SpecialImage
        {
            get
            {
                return IsIOS5Photo ? Photo.ThumbnailFSIRef?.SpecialImage ?? Photo.FSIRef?.SpecialImage : base.SpecialImage;
            }
        }

        public override string SpecialIconPath
        {
            get
            {
                var x = IsIOS5Photo ? Photo.ThumbnailFSIRef?.SpecialIconPath ?? Photo.FSIRef?.SpecialIconPath : null;
                return x ?? base.SpecialIconPath;
            }
        }

        /// <summary>
        /// Shows a badge only for record-backed photos that have no thumbnail item. Cloud assets
        /// get the cloud icon, videos get the video icon, and everything else gets none.
        /// </summary>
        public override Bitmap SpecialIcon
        {
            get
            {
                if (!IsIOS5Photo || Photo.ThumbnailFSIRef != null) return null;

                if (Photo.IsCloudAsset)
                    return Properties.Resources.cloud_photo;
                if (Photo._photoType == MPPhotoType.Video)
                    return Properties.Resources.quicktime_icon;
                return null;
            }
        }

        public override bool HandlesContextMenu_ExportToDestination => true;

        /// <summary>
        /// Record-backed photos take the thumbnail's status when a thumbnail item exists and the
        /// main file's status otherwise. A null result falls back to the base status.
        /// </summary>
        public override IESpecialIconStatus SpecialIconStatus
        {
            get
            {
                var x = IsIOS5Photo ? Photo.ThumbnailFSIRef != null ? Photo.ThumbnailFSIRef.SpecialIconStatus : Photo.FSIRef?.SpecialIconStatus : null;
                return x ?? base.SpecialIconStatus;
            }
        }

        public override bool NeedsLoadForPreview
        {
            get
            {
                if (!IsIOS5Photo)
                    return false;

                // A missing item counts as not loaded because null != true, so a record-backed
                // photo without a thumbnail item always needs loading.
                var thumbFileNotLoaded = Photo.ThumbnailFSIRef?.CachedFilePathIsLoaded != true;
                var mainFileNotLoaded = Photo.FSIRef?.CachedFilePathIsLoaded != true;
                if (thumbFileNotLoaded || mainFileNotLoaded)
                    return true;

                return base.NeedsLoadForPreview;
            }
        }

        public override string _CacheFile()
        {
            // only do this for iOS 5 photos lol
            if (_podImageData != null)
                return base._CacheFile();

            // Returns null when there is neither database data nor a record.
            if (!IsIOS5Photo)
                return null;

            // Caches the thumbnail when it exists and otherwise the main file, then blocks until
            // that task finishes. The other file is not cached here.
            var task = Photo.ThumbnailFSIRef?.CacheFile() ?? Photo.FSIRef?.CacheFile();
            task?.Wait();
            return task?.Result;
        }

        /// <summary>
        /// Preview details come from the main file item and are null when there is none.
        /// </summary>
        public override string PreviewDetail_Location => FSIRef?.PreviewDetail_Location;
        public override string PreviewDetail_ServiceString => FSIRef?.PreviewDetail_ServiceString;
    }
}
