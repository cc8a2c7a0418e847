/*
 * Loads the media library and photo databases for one device and tracks each load in a status
 * field and a busy indicator. For media, LoadAndParseMediaLibrary tries three database layouts in
 * a fixed order: the MediaLibrary.sqlitedb layout, the Library/Dynamic/Locations .itdb set, and
 * then the older iTunesDB file. It stops at the first layout whose files are found on the device.
 * The chosen parser takes over from there, and MediaLibraryFinishedParsing later refreshes the
 * media tree and clears the busy item. Photos follow the same pattern with two parsers, the iOS 5
 * one first. A single static flag is shared by every instance.
 */
using System;
using System.IO;

using Selmelin;
using iExplorer.Database_Parsing.Media;
using iExplorer.Database_Parsing.Photos;
using iExplorer.Properties;
using iExplorer.Utilities;

namespace iExplorer
{
    internal class IEDeviceDatabaseManager
    {	
        /// <summary>
        /// A load is started only from NotLoaded, so any other value keeps the load methods from
        /// running a second time.
        /// </summary>
        public enum DatabaseStatus { NotLoaded, Loading, Loaded, FailedToLoad };
        public const string busyStatus_loadingMediaLibrary  = "Loading Media Library...";
        public const string busyStatus_loadingPhotosDatabase = "Loading Photos...";

        /// <summary>
        /// Static, so a single flag is shared by every device's manager.
        /// </summary>
        private static bool autoTransferInProgress = false;

        private IEDeviceRootFSI    _deviceRootFSI;
        private IEDeviceMediaCollection _mediaCollection;
        private IEDevicePhotoCollection _photoCollection;

        // Database load status                                
        public DatabaseStatus MediaLibraryDBStatus;     // ITUNESdb, MediaLibrary.sqlitedb
        /// <summary>
        /// Not assigned in the constructor; as an enum field it starts at NotLoaded, the first
        /// member.
        /// </summary>
        public DatabaseStatus PhotosDBStatus;           // Photo Database
        
        // The status manager items associated with this device
        public MPStatusManager.MPStatusItem MediaLibraryLoadingStatusItem;
        public MPStatusManager.MPStatusItem PhotoLibraryStatusItem;
        
        #region Access to Internal Variables
        internal IEDeviceRootFSI DeviceRootFSI {
            get { return _deviceRootFSI; }
            set { _deviceRootFSI = value; }
        }

        internal IEDeviceMediaCollection MediaCollection {
            get { return _mediaCollection; }
            set { _mediaCollection = value; }
        }

        internal IEDevicePhotoCollection PhotoCollection {
            get { return _photoCollection; }
            set { _photoCollection = value; }
        }

        public iExplorer.Database_Parsing.Photos.IEClassicPhotosDatabase ClassicPhotosDatabase { get; set; }
        #endregion

        public static bool AutoTransferInProgress {
            get { return autoTransferInProgress; }
            set { autoTransferInProgress = value; }
        }
        
        //////////////////// F U N C T I O N S //////////////////
        #region INITS - and Mounting Functions
        public IEDeviceDatabaseManager(IEDeviceRootFSI devRootFSI)
        {
            _deviceRootFSI = devRootFSI;
            MediaLibraryDBStatus = DatabaseStatus.NotLoaded;
            // The media collection exists from construction, before any parser has filled it.
            _mediaCollection = new IEDeviceMediaCollection();
        }
        #endregion

        #region Media Loading and Parsing Functions
            #region Try to Load and Parse Media Library

            /// <summary>
            /// The oldest layout is checked last. Success only means the iTunesDB item exists and
            /// has a cached path; the parser is given the device root rather than that path.
            /// </summary>
            private bool LoadITunesDBTypeLibrary() {
                var loadSuccess = false;
                var relativePath     = MPUtilities.CombineDevicePath(_deviceRootFSI.ITunesControlDirectoryName,
                                                                               "iTunes/iTunesDB");
                var fsiITunesDB      = _deviceRootFSI.FSIMedia.GetChildWithPath(relativePath);
                if (fsiITunesDB != null) {
                    var itunesDBPath     = fsiITunesDB.CachedFilePath;
                    if (itunesDBPath != null) {
                        var newMediaParser = new MPITunesDBParser(_deviceRootFSI);
                        newMediaParser.BeginParsing();
                        loadSuccess = true;
                    }
                }
                return loadSuccess;
            }

            /// <summary>
            /// All three .itdb files must be present; if any lookup returns null, the method
            /// reports failure so the next layout can be tried.
            /// </summary>
            private bool LoadIOS3TypeMediaLibrary()
            {
                bool loadSuccess = false;

                String relativePath_libraryItdb = MPUtilities.CombineDevicePath(_deviceRootFSI.ITunesControlDirectoryName,
                                                                                "iTunes/iTunes Library.itlp/Library.itdb");
                String relativePath_dynamicItdb = MPUtilities.CombineDevicePath(_deviceRootFSI.ITunesControlDirectoryName,
                                                                                "iTunes/iTunes Library.itlp/Dynamic.itdb");
                String relativePath_locationsItdb = MPUtilities.CombineDevicePath(_deviceRootFSI.ITunesControlDirectoryName,
                                                                                      "iTunes/iTunes Library.itlp/Locations.itdb");
                var fsiLibraryItdb  = _deviceRootFSI.FSIMedia.GetChildWithPath(relativePath_libraryItdb);
                var fsiDynamicItdb  = _deviceRootFSI.FSIMedia.GetChildWithPath(relativePath_dynamicItdb);
                var fsiLocationsItdb = _deviceRootFSI.FSIMedia.GetChildWithPath(relativePath_locationsItdb);
                
                if (fsiLibraryItdb != null && fsiDynamicItdb != null && fsiLocationsItdb != null) {
                    var libraryItdbPath  = fsiLibraryItdb.CachedFilePath;
                    var dynamicItdbPath  = fsiDynamicItdb.CachedFilePath;
                    var locationsItdbPath = fsiLocationsItdb.CachedFilePath;
                    
                    var mediaParserOS3 = new MPMediaLibraryParseriOS3_4(this, libraryItdbPath, dynamicItdbPath, locationsItdbPath);
                    mediaParserOS3.InitMediaLibraryParser();
                    loadSuccess = true;
                }
                return loadSuccess;
            }

            /// <summary>
            /// Checked first by LoadAndParseMediaLibrary, so a device that has
            /// MediaLibrary.sqlitedb never reaches the older layouts.
            /// </summary>
            private bool LoadIOS5TypeMediaLibrary()
            {
                bool loadSuccess = false;

                var mediaLibraryPathDevice = MPUtilities.CombineDevicePath(_deviceRootFSI.ITunesControlDirectoryName,
                                                                           "iTunes/MediaLibrary.sqlitedb");
                var mediaLibraryFSI = _deviceRootFSI.FSIMedia.GetChildWithPath(mediaLibraryPathDevice);
                // Success is reported whenever MediaLibrary.sqlitedb exists; its -shm and -wal
                // companions are moved beside it when the device has both, and the parser starts
                // either way (a database at rest needs neither).
                if (mediaLibraryFSI != null) {
                    var mediaLibraryPath = mediaLibraryFSI.CachedFilePath;
                    
                    // Companion names are formed by appending the suffix, e.g.
                    // ".../iTunes/MediaLibrary.sqlitedb" gives
                    // ".../iTunes/MediaLibrary.sqlitedb-wal".
                    var shmFilePathDevice = mediaLibraryPathDevice + "-shm";
                    var walFilePathDevice = mediaLibraryPathDevice + "-wal";
                    
                    var fsiSHMPath = _deviceRootFSI.FSIMedia.GetChildWithPath(shmFilePathDevice);
                    var fsiWALPath = _deviceRootFSI.FSIMedia.GetChildWithPath(walFilePathDevice);
                    
                    if (fsiSHMPath != null && fsiWALPath != null) {
                        var shmPath = fsiSHMPath.CachedFilePath;
                        var walPath = fsiWALPath.CachedFilePath;

                        // SQLite looks for the -shm and -wal files beside the database under the
                        // same base name, so the cached copies are moved there. A move is skipped
                        // when the target already exists, because File.Move will not overwrite.
                        if ( File.Exists(shmPath) && !File.Exists(mediaLibraryPath + "-shm") )   
                            File.Move(shmPath, mediaLibraryPath + "-shm");
                        if ( File.Exists(walPath) && !File.Exists(mediaLibraryPath + "-wal") )   
                            File.Move(walPath, mediaLibraryPath + "-wal");
                    }
                    
                    var newMediaLibrary = new MPMediaLibraryParseriOS5(this, mediaLibraryPath);                    
                    newMediaLibrary.InitMediaLibraryParser();
                    loadSuccess = true;
                }
                
                return loadSuccess;
            }
            #endregion    

            /// <summary>
            /// On success the status stays Loading and the busy item stays up. The busy item is
            /// removed in MediaLibraryFinishedParsing.
            /// </summary>
            internal void LoadAndParseMediaLibrary() {
                if (MediaLibraryDBStatus == DatabaseStatus.NotLoaded) {
                    MediaLibraryDBStatus = DatabaseStatus.Loading;
                    MediaLibraryLoadingStatusItem = MPStatusManager.CreateIndefiniteItem(busyStatus_loadingMediaLibrary);
                
                    var loadSuccess = LoadIOS5TypeMediaLibrary();
                    // Each fallback runs only when the previous layout was not found, giving the
                    // order sqlitedb, then .itdb, then iTunesDB.
                    if (!loadSuccess) loadSuccess = LoadIOS3TypeMediaLibrary();
                    if (!loadSuccess) loadSuccess = LoadITunesDBTypeLibrary();
                    // Only when all three layouts fail is the load marked FailedToLoad and the
                    // busy item taken down.
                    if (!loadSuccess) {
                        MediaLibraryDBStatus = DatabaseStatus.FailedToLoad;
                        MPStatusManager.RemoveItem(MediaLibraryLoadingStatusItem);
                        MediaLibraryLoadingStatusItem = null;
                    }
                }
            }

            /// <summary>
            /// Matching against iTunes happens before the media tree is refreshed, and only when
            /// the user setting allows it.
            /// </summary>
            public void MediaLibraryFinishedParsing() {
                if (Settings.Default.CheckiTunesForExistingTracks) {
                    MatchDatabaseItemsToiTunesLibrary();
                }
                
                _deviceRootFSI.FSIMediaLibrary.RefreshChildren();

                MPStatusManager.RemoveItem(MediaLibraryLoadingStatusItem);
                MediaLibraryLoadingStatusItem = null;
            }

            public void MatchDatabaseItemsToiTunesLibrary() {
                MPStatusManager.SimpleStatusBlock("Matching device items to iTunes database...",
                                                     () => {
                    var trackArray = MediaCollection.AllMediaTracks;
                    MPiTunesLibrary.MatchDeviceTracksToiTunesTracks(ref trackArray);
                });

                // The flag is set once the matching block has been handed to SimpleStatusBlock.
                MediaCollection.matchedDeviceMediaCollectionWithiTunesLibrary = true;
            }
            #endregion

        #region Photos

        /// <summary>
        /// Same pattern as the media load: a single attempt out of NotLoaded, the iOS 5 parser
        /// first, then the older photo database parser.
        /// </summary>
        internal void LoadAndParsePhotos()
        {
            if (PhotosDBStatus == DatabaseStatus.NotLoaded) {
                PhotosDBStatus  = DatabaseStatus.Loading;
                PhotoLibraryStatusItem = MPStatusManager.CreateIndefiniteItem(busyStatus_loadingPhotosDatabase);

                var photosParserIOS5 = new MPPhotosParseriOS5(_deviceRootFSI);
                var loadSuccess      = photosParserIOS5.Start();

                if (!loadSuccess) {
                    var photosParserIOS3 = new MPPhotoDatabaseParser(_deviceRootFSI);
                    loadSuccess = photosParserIOS3.StartParsing();
                }
                
                // The status item is removed only on failure; on success the status stays Loading
                // here.
                if (!loadSuccess) {
                    PhotosDBStatus = DatabaseStatus.FailedToLoad;
                    MPStatusManager.RemoveItem(PhotoLibraryStatusItem);
                    PhotoLibraryStatusItem = null;
                }
            }
        }
        #endregion
    } // End IEDeviceDatabaseManager class
} // End namespace iExplorer
