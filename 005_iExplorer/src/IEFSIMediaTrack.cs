/*
 * Presents one media-library track from a device as a read-only file system item, so the explorer
 * can list, filter, preview and copy it. Display values such as title, rating stars, durations and
 * sizes are formatted from the wrapped Track. Reading, writing, opening, caching, streaming and
 * copying are passed on to FSIRef, the item found under the device's media root at the track's
 * file source path. Several derived values are kept in the item's Cache under fixed keys once
 * computed. Copying updates the track's status and computer location, and raises TrackStatus
 * change notifications.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Humanizer;
using iExplorer.File_System_Item;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Utilities;
using IDeviceLibrary;

namespace iExplorer {
    public class IEFSIMediaTrack : FileSystemItem {

        public MPMediaTrack Track { get; }

        /// <summary>
        /// The item holds the MPMediaTrack object itself, so status changes made through this item
        /// are seen by any other code holding the same track.
        /// </summary>
        public IEFSIMediaTrack(IEFSIMediaRoot parentFSI, MPMediaTrack t) : base(parentFSI, FSItemType.MediaTrack, true) {
            Track = t;
        }

        public override string DisplayName
        {
            get
            {
                // Cached after the first read, so a later change to the track's name does not show
                // here until the cache entry is gone.
                const string cacheKey = "iExplorer.IEFSIMediaTrack.DisplayName";
                if (Cache.Contains(cacheKey))
                    return Cache.Retrieve<string>(cacheKey);

                string val;
                // A null or empty title shows a placeholder instead of a blank entry.
                if (String.IsNullOrEmpty(Title))
                {
                    val = "(untitled track)";
                    Cache.Store(cacheKey, val);
                    return val;
                }
                val = $"{MPUtilities.RemoveInvalidPathChars(Title)}";
                Cache.Store(cacheKey, val);
                return val;
            }
        }
        /// <summary>
        /// The drag name and the mounted path use the track's virtual file name, not DisplayName,
        /// so they do not depend on the cached title.
        /// </summary>
        public override string FileNameForDragging => Track.VirtualFileName;

        public override string MountedRelativePath => Track.VirtualFileName;

        /// <summary>
        /// A track whose file is only in the cloud is neither mountable nor exportable; see
        /// IsAvailable.
        /// </summary>
        public override bool IsMountable => IsAvailable;
        public IEDeviceDatabaseManager DeviceDatabaseManager => ParentDeviceRootFSI.DeviceDatabaseManager;

        public IEDeviceMediaCollection MediaCollection => DeviceDatabaseManager.MediaCollection;

        /// <summary>
        /// Prefers the track's extension, e.g. ".mp3" becomes "MP3". When the extension is null it
        /// falls back to the referenced file's TypeString, and it is null if that lookup also
        /// fails.
        /// </summary>
        public string FileExtensionType => Track.FileExtension?.TrimStart('.').ToUpper() ?? FSIRef?.TypeString;

        /// <summary>
        /// This FSI refers to the file resource represented by this Track on the device
        /// </summary>
        public FileSystemItem FSIRef
        {
            get
            {
                // Resolved once and cached, including a null result. A cloud-only track has no
                // device file and resolves to null without any lookup.
                const string cacheKey = "iExplorer.IEFSIMediaTrack.FSIRef";
                if (Cache.Contains(cacheKey))
                    return Cache.Retrieve<FileSystemItem>(cacheKey);

                if (Track.DeviceFileIsInICloud)
                {
                    FileSystemItem val1 = null;
                    Cache.Store(cacheKey, val1);
                    return val1;
                }

                // A miss marks the track as a failed transfer with a copy error and an exception
                // naming the path, so the problem shows in the track's status.
                var fsiResult = ParentDeviceRootFSI.FSIMedia.ChildWithPath(Track.fileSource);
                if (fsiResult == null)
                {
                    Track.status = MPMediaTrackStatus.FailedTransfer;
                    Track.transferError = MPMediaTrackTransferErrorType.CopyFileError;
                    Track.TransferException = new Exception($"Unable to locate file '{Track.fileSource}'");
                    FileSystemItem val2 = null;
                    Cache.Store(cacheKey, val2);
                    return val2;
                }

                // Subscribing only when a result is first resolved adds the handler once per
                // cached lookup. The handler re-raises the file's property changes as this track's
                // own.
                fsiResult.PropertyChanged += FSIRef_PropertyChanged;
                FileSystemItem val = fsiResult;
                Cache.Store(cacheKey, val);
                return val;
            }
        }

        private void FSIRef_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            OnPropertyChanged(e.PropertyName);
        }
        /// <summary>
        /// Reads and writes go to the referenced file. With no file, reads return null and writes
        /// report 0 bytes.
        /// </summary>
        public override byte[] ReadBytes(long dataOffset, int dataLength) => FSIRef?.ReadBytes(dataOffset, dataLength);

        public override byte[] ReadBytes(long dataOffset, int dataLength, bool autoClose = true) => FSIRef?.ReadBytes(dataOffset, dataLength, autoClose);

        /// <summary>
        /// Opening and closing do nothing when FSIRef is null.
        /// </summary>
        public override void OpenFileRef(OpenMode openMode = OpenMode.Read)
        {
            FSIRef?.OpenFileRef(openMode);
        }
        public override void CloseFileRef()
        {
            FSIRef?.CloseFileRef();
        }
        public override int WriteBytes(long dataOffset, byte[] buffer) => FSIRef?.WriteBytes(dataOffset, buffer) ?? 0;

        public override int WriteBytes(long dataOffset, byte[] buffer, bool autoClose = true) => FSIRef?.WriteBytes(dataOffset, buffer, autoClose) ?? 0;

        /// <summary>
        /// The cast on ParentNode throws unless the parent is a media root. The as-cast gives null
        /// when that root's parent is not a device root.
        /// </summary>
        public IEDeviceRootFSI ParentDeviceRootFSI => ParentMediaRoot.ParentNode as IEDeviceRootFSI;

        public IEFSIMediaRoot ParentMediaRoot => (IEFSIMediaRoot)ParentNode;

        public string Artist => Track.artist;

        public string Title => Track.name;

        public string Album => Track.album;

        public string Genre => Track.genre;

        public uint Rating => Track.rating;

        /// <summary>
        /// Only a likedState of exactly 1 counts as a favorite.
        /// </summary>
        public bool Favorite => Track.likedState == 1;

        public string RatingStars
        {
            get
            {
                // Gives one star per rating unit, e.g. Rating 3 gives "★★★". Windows XP gets
                // asterisks instead, and a rating of 0 gives an empty string.
                if (Rating == 0)
                    return "";

                char character = '★';
                var val1 = "";
                if (MPUtilities.IsWindowsXP())
                    character = '*';
                for (var i = 0; i < Rating; i++)
                    val1 = $"{val1}{character}";

                return val1;
            }
        }

        /// <summary>
        /// A zero play count, and likewise a zero bit rate, year or track number below, shows as an
        /// empty string rather than "0".
        /// </summary>
        public string PlayCount => Track.playCount != 0U ? $"{Track.playCount}" : "";

        public override string FileType
        {
            get
            {
                // A non-null Track.fileType is returned directly. Only the extension-based
                // fallback goes through the cache.
                const string cacheKey = "iExplorer.IEFSIMediaTrack.FileType";
                if (Cache.Contains(cacheKey))
                    return Cache.Retrieve<string>(cacheKey);

                string result = Track.fileType;
                if (result != null) return result;
                var val = FileExtensionType;
                Cache.Store(cacheKey, val);
                return val;
            }
        }

        public override DateTime? DateModified => Track.dateLastModified;

        public DateTime? DateAdded => Track.dateAdded;

        public string AudioBitRate => Track.bitRate > 0 ? $"{Track.bitRate} kbps" : "";

        public override ulong? FileLength => Track.byteSize;

        public TimeSpan TimeDuration => Track.TimeDuration;

        /// <summary>
        /// Humanizer's Prettify turns the TimeSpan into readable text.
        /// </summary>
        public string FormattedDuration => Track.TimeDuration.Prettify();

        public string Year => Track.year != 0U ? $"{Track.year}" : "";

        public string TrackNumberOnly => Track.trackNumberInAlbum > 0 ? $"{Track.trackNumberInAlbum}" : "";

        /// <summary>"3 of 12", or just "3" without a total; empty without a track number.</summary>
        public string TrackNumberWithTrackCount => Track.trackNumberInAlbum == 0 ? "" : Track.totalTracksInAlbum == 0 ? TrackNumberOnly : $"{Track.trackNumberInAlbum} of {Track.totalTracksInAlbum}";

        /// <summary>Whole seconds of the duration (milliseconds), else of timeInMillis; empty without either.</summary>
        public string DurationInSeconds => Track.duration > 0 ? (Track.duration / 1000).ToString() : Track.timeInMillis > 0 ? (Track.timeInMillis / 1000).ToString() : "";

        /// <summary>The track's size as text; null for a size of 0, so bindings tell it is missing.</summary>
        public string FormattedFileSize => Track.byteSize == 0 ? null : MPUtilities.getFileLengthString(Track.byteSize);

        /// <summary>
        /// When the track has no artwork yet, it is fetched and stored on the Track itself, so
        /// other items wrapping the same track reuse it.
        /// </summary>
        public ImageSource MediaArtwork
        {
            get
            {
                if (Track.ArtworkImage == null)
                    Track.ArtworkImage = MPMediaArtworkManager.GetArtworkImageForTrack(this);
                return Track.ArtworkImage;
            }
        }

        public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.MediaLibrary;

        /// <summary>
        /// Cache paths, preview details and type text all come from the referenced file. Without
        /// one they are null, or false for CachedFilePathIsLoaded.
        /// </summary>
        public override string _CacheFile() => FSIRef?._CacheFile();

        public override string CachedFilePath => FSIRef?.CachedFilePath;

        public override bool CachedFilePathIsLoaded => FSIRef?.CachedFilePathIsLoaded ?? false;

        public override bool IsReadOnly => true;

        public override void WriteStream(System.IO.Stream stream)
        {
        }

        /// <summary>
        /// Only device-path and local-path files can be streamed. Any other referenced type, or no
        /// reference, yields null.
        /// </summary>
        public override ReadableIStream OpenIStreamForRead()
        {
            var fsiref = FSIRef;
            if (fsiref == null) return null;

            if (fsiref.FSIType == FSItemType.DevicePath)
            {
                return new DevicePathIStream(fsiref as IEDevicePathFSI);
            }
            if (fsiref.FSIType == FSItemType.LocalPath)
            {
                return new LocalPathIStream(fsiref as IELocalFSI);
            }
            return null;
        }

        public override bool HandlesContextMenu_Copy => true;

        /// <summary>
        /// Export follows the same availability rule as mounting.
        /// </summary>
        public override bool HandlesContextMenu_ExportToDestination => IsAvailable;

        public override IEPreviewType PreviewType => FSIRef?.PreviewType ?? IEPreviewType.Unknown;

        /// <summary>
        /// Keeps its own copy of the artwork in SpecialImage, apart from the copy MediaArtwork
        /// stores on the track.
        /// </summary>
        public override ImageSource DisplayImage
        {
            get
            {
                if (SpecialImage == null)
                    SpecialImage = MPMediaArtworkManager.GetArtworkImageForTrack(this);
                return SpecialImage;
            }
        }

        public override bool IsAvailable => !Track.DeviceFileIsInICloud;

        /// <summary>
        /// A missing length counts as 0, and the unsigned value is converted to long for
        /// Humanizer's byte size.
        /// </summary>
        public override Humanizer.Bytes.ByteSize? AggregateFileSize => ((long)FileLength.GetValueOrDefault(0UL)).Bytes();

        public MPMediaTrackStatus TrackStatus
        {
            get => Track.status;
            set
            {
                // Equal values are skipped so that no redundant change notification is raised.
                if (TrackStatus == value)
                    return;
                Track.status = value;
                OnPropertyChanged("TrackStatus");
            }
        }

        public override string PreviewPanelTitle2 => Artist;
        private string SearchAttributesString
        {
            get
            {
                // Title, artist, genre and album are passed through Compact and joined with no
                // separator, then cached. A filter can therefore match across a field boundary:
                // title "Blue" and artist "Sky" give "BlueSky", which matches "esk".
                const string cacheKey = "iExplorer.IEFSIMediaTrack.SearchAttributesString";
                if (Cache.Contains(cacheKey))
                    return Cache.Retrieve<string>(cacheKey);

                var attrs = new List<string> {
                    Title, Artist, Genre, Album
                };
                var val = attrs.Compact().Join("");
                Cache.Store(cacheKey, val);
                return val;
            }
        }

        public override bool MatchesFilterText(string filterText)
        {
            // A blank or whitespace filter matches every track. Any other filter is a
            // case-insensitive substring test against the joined attributes.
            return string.IsNullOrWhiteSpace(filterText) || SearchAttributesString.Contains(filterText, StringComparison.OrdinalIgnoreCase);
        }

        public bool CopyAndImportToItunes()
        {
            return true;
        }

        public override void CopyFileToPath(string path, System.Threading.CancellationToken cancelToken)
        {
            // The status moves to CopyingFile first. After a successful copy, the destination is
            // recorded and the status becomes OnDeviceAndPC; a throw skips both of those steps.
            TrackStatus = MPMediaTrackStatus.CopyingFile;
            if (FSIRef == null)
            {
                throw new Exception("track not found on device at path: " + Track.fileSource);
            }
            FSIRef.CopyFileToPath(path, cancelToken);
            Track.locationOnComputer = path;
            TrackStatus = MPMediaTrackStatus.OnDeviceAndPC;
        }

        public string RelativeMediaTransferPath
        {
            get {
                // Starts from the category folder for the track type, then appends each
                // '|'-separated part of the destination. For example, "A|B" under category C gives
                // C\A\B on Windows.
                var destPath = MPUtilities.GetMediaTransferCopyDestinationRelativePath(this);
                string rtn = MPiTunesUtilities.GetCategoryFolderNameFromTrackType(Track.TrackType);
                destPath.Split('|').Compact().ForEach(x => rtn = System.IO.Path.Combine(rtn, x));
                return rtn;
            }
        }

        public override string PreviewDetail_Location => FSIRef?.PreviewDetail_Location;
        public override string PreviewDetail_ServiceString => FSIRef?.PreviewDetail_ServiceString;
        public override string TypeString => FSIRef?.TypeString;

    }
}
