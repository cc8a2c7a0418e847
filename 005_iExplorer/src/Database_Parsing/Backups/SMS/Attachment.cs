/*
 * Wraps one attachment row from the SMS database, read as a column-name-to-value dictionary,
 * together with the backup root that holds its file. The typed properties read the row again on
 * every access. FSI resolves the stored path to a backup file once and keeps it in a per-instance
 * cache. Image loads a 150-pixel-wide thumbnail lazily: the first read queues LoadImage on a
 * shared scheduler, and change events for Image, CachedImage and ImageLoadingStatus let bindings
 * pick up the result. Setters raise change events for every property derived from the value they
 * replace.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using System.Threading.Tasks;
using System.Windows.Shapes;
using iExplorer.PlistCS;
using iExplorer.Utilities;
using Path = System.IO.Path;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    public class Attachment : INotifyPropertyChanged
    {
        /// <summary>
        /// Backup root used to reach the explorer that resolves domain-relative paths; in this
        /// class only the constructor assigns it.
        /// </summary>
        private IEBackupFSI _backupRootFSI;
        /// <summary>
        /// Raw attachment row that every Sql Data property reads, so replacing it makes all of them
        /// stale, which is why its setter announces so many properties.
        /// </summary>
        private Dictionary<string, object> _sqlData;
        /// <summary>
        /// Drives the lazy load in Image, which starts a load only while this is NotLoaded.
        /// </summary>
        private LoadingStatus _imageLoadingStatus;
        /// <summary>
        /// Thumbnail produced by LoadImage; it stays null until a load succeeds.
        /// </summary>
        private BitmapSource _cachedImage;

        #region Private Properties

        private IEBackupFSI BackupRootFSI
        {
            get { return _backupRootFSI; }
            set
            {
                if (Equals(_backupRootFSI, value)) return;
                _backupRootFSI = value;
                // Announces every property computed from the root, since bindings have no other
                // way to learn they are stale.
                OnPropertyChanged(nameof(BackupExplorer));
                OnPropertyChanged(nameof(FSI));
                OnPropertyChanged(nameof(Image));
                OnPropertyChanged(nameof(BackupRootFSI));
            }
        }

        private Dictionary<string, object> SqlData
        {
            get { return _sqlData; }
            set
            {
                if (Equals(_sqlData, value)) return;
                _sqlData = value;
                // Includes FSI and Image because both depend on the filename column.
                OnPropertyChanged(nameof(Filename));
                OnPropertyChanged(nameof(Icon));
                OnPropertyChanged(nameof(DisplayName));
                OnPropertyChanged(nameof(RowId));
                OnPropertyChanged(nameof(MessageId));
                OnPropertyChanged(nameof(LocalDateTime));
                OnPropertyChanged(nameof(TotalBytes));
                OnPropertyChanged(nameof(IsSticker));
                OnPropertyChanged(nameof(StickerUserInfo));
                OnPropertyChanged(nameof(AttributionInfo));
                OnPropertyChanged(nameof(MimeType));
                OnPropertyChanged(nameof(IsVCardType));
                OnPropertyChanged(nameof(IsFileType));
                OnPropertyChanged(nameof(IsImageType));
                OnPropertyChanged(nameof(UTI));
                OnPropertyChanged(nameof(IsDynamicType));
                OnPropertyChanged(nameof(HideAttachment));
                OnPropertyChanged(nameof(FSI));
                OnPropertyChanged(nameof(Image));
                OnPropertyChanged(nameof(SqlData));
            }
        }

        /// <summary>
        /// Has no null check, so BackupRootFSI must be set before any path lookup.
        /// </summary>
        private IEBackupExplorerFSI BackupExplorer => BackupRootFSI.fsi_BackupExplorer;
        
        /// <summary>
        /// Per-instance store for the resolved FSI, so FindFSI's domain lookups run once per
        /// attachment rather than on every binding read.
        /// </summary>
        private DictionaryCache Cache { get; } = new DictionaryCache();

        #endregion

        #region Init

        public Attachment(IEBackupFSI backupRootFSI, Dictionary<string, object> dbRow)
        {
            BackupRootFSI = backupRootFSI;
            SqlData = dbRow;
        }

        #endregion
        
        #region Sql Data

        /// <summary>
        /// Uses the indexer rather than ValueOrDefault, so a row without a filename column throws
        /// KeyNotFoundException, and a null value makes ToString throw.
        /// </summary>
        public string Filename => SqlData["filename"].ToString();
        
        // Database PK
        public long RowId => (long) SqlData.ValueOrDefault("ROWID");

        /// <summary>
        /// The unboxing cast needs a boxed long: a null value throws NullReferenceException and a
        /// boxed int throws InvalidCastException.
        /// </summary>
        public long MessageId => (long) SqlData.ValueOrDefault("message_id");

        /// <summary>
        /// created_date goes through the seconds-from-2001 helper, and ToLocalTime then converts
        /// the result to the machine's time zone for display.
        /// </summary>
        public DateTime LocalDateTime => MPUtilities.ConvertSecondsFrom2001ToDateTime((long) SqlData.ValueOrDefault("created_date")).ToLocalTime();
        
        /// <summary>
        /// The nullable cast turns a null size into 0, so Chat.AttachmentSize can sum over rows
        /// that lack a size.
        /// </summary>
        public long TotalBytes => (long?) SqlData.ValueOrDefault("total_bytes") ?? 0;

        /// <summary>
        /// Any positive stored flag counts as a sticker, and 0 does not.
        /// </summary>
        public bool IsSticker => (long) SqlData.ValueOrDefault("is_sticker") > 0;

        /// <summary>
        /// Parses the plist on every read, with no caching. Returns null when the column is not a
        /// byte array or the plist root is not a dictionary.
        /// </summary>
        public Dictionary<string, object> StickerUserInfo 
            => StickerUserInfoRaw is byte[] bytes 
                ? Plist.readPlist(bytes) as Dictionary<string, object> 
                : null;
        private byte[] StickerUserInfoRaw => SqlData.ValueOrDefault("sticker_user_info") as byte[];
        
        public Dictionary<string, object> AttributionInfo 
            => AttributionInfoRaw is byte[] bytes 
                ? Plist.readPlist(bytes) as Dictionary<string, object> 
                : null;
        private byte[] AttributionInfoRaw => SqlData.ValueOrDefault("attribution_info") as byte[];
        
        /// <summary>
        /// A null mime type becomes "", so the type flags below can call Contains safely; an empty
        /// value leaves IsFileType true.
        /// </summary>
        public string MimeType => SqlData.ValueOrDefault("mime_type")?.ToString() ?? "";
        
        /// <summary>
        /// Has no fallback like MimeType, so it needs a non-null uti value, and IsDynamicType
        /// depends on that too.
        /// </summary>
        public string UTI => SqlData.ValueOrDefault("uti").ToString();

        // UTI: Unknown type declaration
        public bool IsDynamicType => UTI.StartsWith("dyn.");
        
        /// <summary>
        /// Ordinal, case-sensitive substring tests. "image/jpeg" sets IsImageType, "text/vcard"
        /// sets IsVCardType, and "application/pdf" sets neither, so IsFileType is true.
        /// </summary>
        public bool IsVCardType => MimeType.Contains("vcard");
        public bool IsImageType => MimeType.Contains("image") || MimeType.Contains("img");
        public bool IsFileType => !IsVCardType && !IsImageType;

        /// <summary>
        /// Only a stored true or nonzero value hides the attachment; null or a missing column shows it.
        /// </summary>
        public bool HideAttachment => Convert.ToBoolean(SqlData.ValueOrDefault("hide_attachment"));
        #endregion
        
        #region Files

        public IEBackupPathFSI FSI
        {
            get
            {
                // A fixed key is enough because the cache belongs to this instance and this is the
                // only entry stored in it.
                const string cacheKey = "iExplorer.Database_Parsing.Backups.SMS.Attachment.FSI";
                if (Cache.Contains(cacheKey))
                    return Cache.Retrieve<IEBackupPathFSI>(cacheKey);
                // The first lookup's result is stored, and later reads are answered from the
                // cache.
                var fsi = FindFSI();
                Cache.Store(cacheKey, fsi);
                return fsi;
            }
        }
        
        private IEBackupPathFSI FindFSI()
        {
            var filename = SqlData["filename"].ToString();
            
            // This guard also protects the filename[0] index below from an empty string.
            if (String.IsNullOrEmpty(filename)) return null;
            
            // Nothing before the filename means we can guess not just the domain but also the folder up to the camera files.
            if (filename[0] != '/' && filename[0] != '~')
            {
                // A bare name such as "IMG_0001.JPG" becomes "/Media/DCIM/100APPLE/IMG_0001.JPG"
                // in CameraRollDomain; no other DCIM folder is tried.
                return BackupExplorer.GetBackupPathFSI("CameraRollDomain",
                    "/Media/DCIM/100APPLE/" + filename);
            }

            // Absolute Path
            var index = filename.IndexOf("/SMS/");
            // Keeps the path from "/SMS/" onward and prefixes "/Library". For example,
            // "~/Library/SMS/Attachments/0a/10/photo.jpeg" becomes
            // "/Library/SMS/Attachments/0a/10/photo.jpeg". It is looked up in MediaDomain first,
            // and in HomeDomain only if that returns null.
            if (index >= 0)
            {
                filename = "/Library" + filename.Substring(index);
                return BackupExplorer.GetBackupPathFSI("MediaDomain", filename) ??
                       BackupExplorer.GetBackupPathFSI("HomeDomain", filename);
            }

            // A path that starts with '/' or '~' but has no "/SMS/" segment resolves to null.
            return null;
        }

        #endregion
        
        #region Image Load

        /// <summary>
        /// Static, so every attachment shares it: at most four thumbnail loads run at once, however
        /// many rows a view shows.
        /// </summary>
        static LimitedConcurrencyLevelTaskScheduler ImageLoadScheduler = new LimitedConcurrencyLevelTaskScheduler(4);
        static TaskFactory ImageLoadTaskFactory = new TaskFactory(ImageLoadScheduler);

        /// <summary>
        /// The setter also announces Image, because Image's getter acts on this state.
        /// </summary>
        public LoadingStatus ImageLoadingStatus
        {
            get => _imageLoadingStatus;
            set
            {
                if (_imageLoadingStatus == value) return;
                _imageLoadingStatus = value;
                OnPropertyChanged(nameof(Image));
                OnPropertyChanged(nameof(ImageLoadingStatus));
            }
        }

        /// <summary>
        /// When queued by Image, this runs on a worker of ImageLoadScheduler, and it may block that
        /// worker while the file is cached.
        /// </summary>
        public void LoadImage()
        {
            try
            {
                // Returns at once when no file was resolved or its lowercased extension is not in
                // ExtensionTypes.Image; the finally block then marks the attachment NotFound.
                if (FSI?.Extension == null || !ExtensionTypes.Image.Contains(FSI.Extension.ToLower())) return;
                
                // When no local copy exists yet, CacheFile runs and Wait blocks until it finishes.
                // If CachedFilePath is still null afterwards, the Uri constructor throws and the
                // status ends as NotFound.
                if (FSI?.CachedFilePath == null)
                    FSI?.CacheFile().Wait();

                var bitmap = new BitmapImage();
                bitmap.BeginInit();
                bitmap.UriSource = new Uri(FSI.CachedFilePath);
                // Decoding only to 150 pixels wide gives a small thumbnail; WPF scales the height
                // to keep the aspect ratio.
                bitmap.DecodePixelWidth = 150;
                bitmap.EndInit();
                // Freezing lets the bitmap, built on a worker thread, be used by the UI thread.
                bitmap.Freeze();
                CachedImage = bitmap;
            }
            finally
            {
                // Runs after success, an early return or an exception, so the status never stays
                // Loading. Success is judged only by whether CachedImage is set.
                ImageLoadingStatus = CachedImage == null ? LoadingStatus.NotFound : LoadingStatus.Loaded;
            }
        }

        /// <summary>
        /// The setter also announces Image, so a bound view refreshes when the worker assigns the
        /// thumbnail.
        /// </summary>
        public BitmapSource CachedImage
        {
            get => _cachedImage;
            set
            {
                if (Equals(_cachedImage, value)) return;
                _cachedImage = value;
                OnPropertyChanged(nameof(Image));
                OnPropertyChanged(nameof(CachedImage));
            }
        }

        public BitmapSource Image
        {
            get
            {
                // The status moves to Loading before the load is queued. Repeated reads, including
                // the re-read prompted by the change event raised here, therefore never queue a
                // second load.
                if (ImageLoadingStatus == LoadingStatus.NotLoaded)
                {
                    ImageLoadingStatus = LoadingStatus.Loading;
                    ImageLoadTaskFactory.StartNew(LoadImage);
                }
                // Returns null until the worker sets CachedImage; that setter's change event then
                // prompts bindings to read again.
                return CachedImage;
            }
        }
        #endregion
        
        #region GUI

        /// <summary>
        /// Large icon from IconManager for the extension of Filename, such as ".jpeg"; it is looked
        /// up again on every read.
        /// </summary>
        public BitmapSource Icon => Filename != null 
                ? IconManager.GetLargeIcon(Path.GetExtension(Filename), true, false) 
                : null;

        /// <summary>
        /// For example, "~/Library/SMS/Attachments/0a/10/photo.jpeg" gives "photo.jpeg".
        /// </summary>
        public string DisplayName => Path.GetFileName(Filename ?? "");

        #endregion
        
        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName)
        {
            // The delegate is copied to a local first, because events here can be raised from the
            // image-loading worker while another thread unsubscribes.
            var handler = PropertyChanged;
            handler?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
        
    }
}
