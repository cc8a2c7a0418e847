/*
 * Loads the device's Photos SQLite database into a photo collection that other code can browse.
 * Start finds Photos.sqlite and its -shm and -wal companion files under the media root and takes
 * their local cached copies. It moves the companions next to the cached main file, stores that
 * path in _photosDBPath, and starts a worker thread. The thread runs these steps in order: read
 * assets, read albums, apply Z_PRIMARYKEY entity names, link assets to albums through a join
 * table, drop empty albums, then publish the result to the device database manager. The
 * foundRecordedVideos field is set while assets are read and is read by the two album steps, so
 * assets must be parsed first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using Selmelin;
using System.Threading;
using IDeviceLibrary;
using TorriVo;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// Sealed subclass of MPPhotosParserBase; _deviceRootFSI and _photosDBPath are not declared
    /// here and come from that base. An instance is used by calling Start once, and the parse
    /// result comes back through the device database manager rather than a return value.
    /// </summary>
    internal sealed class MPPhotosParseriOS5 : MPPhotosParserBase
    {
        // Album kind codes
        private const int ZKIND_FACE = 15;
        /// <summary>
        /// ZKIND values are compared with ZGENERICALBUM.ZKIND in GetPhotoAlbumType. Any kind not
        /// matched there becomes a Generic album.
        /// </summary>
        private const int ZKIND_CAMERA_ROLL = 1000;
        private const int ZKIND_EVENT = 1551;
        private const int ZKIND_PROGRESS_SYNC = 3571;
        private const int ZKIND_PROGRESS_OTA_RESTORE = 3572;
        private const int ZKIND_PROGRESS_FS_IMPORT = 3573;
        private const int ZKIND_PHOTO_STREAM = 1602;
        private const string THUMBNAILS_PATH = "PhotoData/Thumbnails/120x120.ithmb";

        // 'Photos.sqlite' Tables:

        private const string TABLE__ZGENERICASSET = "ZGENERICASSET";
        
        private const string TABLE__ZGENERICALBUM = "ZGENERICALBUM";
        
        /// <summary>
        /// This is the first join table AddAssetsToAlbums tries. When loading it throws, other
        /// table and column name pairs are tried in turn.
        /// </summary>
        private const string TABLE__Z_6ASSETS = "Z_6ASSETS";
        
        private const string TABLE__Z_PRIMARYKEY = "Z_PRIMARYKEY";

        private const string TABLE__ZADDITIONALASSETATTRIBUTES = "ZADDITIONALASSETATTRIBUTES";

        // 'ZGENERICASSET' Columns:

        private const string COL__Z_PK = "Z_PK";
        
        private const string COL__ZWIDTH = "ZWIDTH";

        private const string COL__ZHEIGHT = "ZHEIGHT";

        private const string COL__ZDIRECTORY = "ZDIRECTORY";

        private const string COL__ZFILENAME = "ZFILENAME";

        private const string COL__ZTITLE = "ZTITLE";

        private const string COL__ZDATECREATED = "ZDATECREATED";

        private const string COL__ZTHUMBNAILINDEX = "ZTHUMBNAILINDEX";

        private const string COL__ZUNIFORMTYPEIDENTIFIER = "ZUNIFORMTYPEIDENTIFIER";

        private const string COL__ZORIENTATION = "ZORIENTATION";

        // 'ZGENERICALBUM' Columns:

        // Z_PK
        // ZTITLE
        // Z_ENT

        private const string COL__Z_ENT = "Z_ENT";

        private const string COL__ZKIND = "ZKIND";

        /// <summary>
        /// Read into MPPhotoAlbum.zKeyAsset by BuildAlbums.
        /// </summary>
        private const string COL__ZKEYASSET = "ZKEYASSET";

        // 'Z_6ASSETS' Columns:
        private const string COL__Z_6ALBUMS = "Z_6ALBUMS";

        private const string COL__Z_11ASSETS = "Z_11ASSETS";

        // 'Z_PRIMARYKEY' Columns:
        private const string COL__Z_NAME = "Z_NAME";

        /// <summary>
        /// Set to true by BuildPhotosList when any kept asset is a video, and never reset.
        /// BuildAlbums reads it to create the "Recorded Videos" album under key -1, and
        /// AddAssetsToAlbums reads it to fill that album. Both rely on the same flag value so that
        /// albums[-1L] exists when it is looked up.
        /// </summary>
        private bool foundRecordedVideos = false;

        /// <summary>
        /// Only stores the device root. Nothing is read until Start is called.
        /// </summary>
        public MPPhotosParseriOS5(IEDeviceRootFSI devRootFSI)
        {
            _deviceRootFSI = devRootFSI;
        }

        /// <summary>
        /// Returns true only when the main database has a local copy and the worker thread has been
        /// launched. A false result means no parse runs and no collection is published.
        /// </summary>
        internal bool Start()
        {
            bool started = false;

            // Paths are relative to FSIMedia. SQLite keeps a WAL-mode database's recent writes in
            // the companion -wal file and its index in the -shm file.
            string origDBPath = "PhotoData/Photos.sqlite";
            string origSHMDBPath = origDBPath + "-shm";
            string origWALDBPath = origDBPath + "-wal";

            IEFileSystemItem dbFSI = _deviceRootFSI.FSIMedia.GetChildWithPath(origDBPath);
            IEFileSystemItem dbSHMFSI = _deviceRootFSI.FSIMedia.GetChildWithPath(origSHMDBPath);
            IEFileSystemItem dbWALFSI = _deviceRootFSI.FSIMedia.GetChildWithPath(origWALDBPath);

            // Without the main database the method returns false and does nothing else.
            if (dbFSI != null)
            {
                string localDBPath = null;
                // localDBPath is assigned inside the status block and checked after it, so it
                // stays null if the block never set it and Start then returns false.
                MPStatusManager.SimpleStatusBlock("Loading Photos Database", () =>
                {
                    localDBPath = dbFSI.CachedFilePath;

                    // The companions are only moved when both exist on the device. With just one,
                    // the main file is opened alone.
                    if (dbSHMFSI != null && dbWALFSI != null)
                    {
                        string localSHMDBPath = dbSHMFSI.CachedFilePath;
                        string localWALDBPath = dbWALFSI.CachedFilePath;

                        // Here we're going to RENAME the SHM and WAL database paths so that they match the (possible) path name
                        // of the main database.  Because SQLite's storing its data in a temp directory, it uses -shm and -wal
                        // extensions on the end of the main DB file to find its subsequent database files.  If they're not there,
                        // we'll be missing data.
                        if (File.Exists(localSHMDBPath) && !File.Exists(localDBPath + "-shm"))
                        {
                            // Moves only when no file already has the target name, because
                            // File.Move throws if the destination exists. Example: a cached main
                            // file at C/Photos.sqlite makes the -shm copy move to
                            // C/Photos.sqlite-shm.
                            File.Move(localSHMDBPath, localDBPath + "-shm");
                        }
                        if (File.Exists(localWALDBPath) && !File.Exists(localDBPath + "-wal"))
                        {
                            File.Move(localWALDBPath, localDBPath + "-wal");
                        }
                    }
                });

                // Also guards against the cached main file having vanished from disk.
                if (localDBPath != null && File.Exists(localDBPath))
                {
                    // Must be set before the thread starts, because PhotosParseThreadStart and
                    // every Build method open this path.
                    _photosDBPath = localDBPath;

                    // A new Thread is a foreground thread by default, so the parse keeps running
                    // even if the caller returns.
                    Thread parseThread = new Thread(new ThreadStart(PhotosParseThreadStart));
                    parseThread.Name = "PhotosParseThread";
                    parseThread.Start();

                    started = true;
                }
            }

            return started;
        }

        /// <summary>
        /// Returns -1 instead of throwing when GetOrdinal fails, for example when a column is
        /// absent from this database. SafeSQLOrdRead then turns the -1 into null for every row.
        /// </summary>
        private int SafeSQLGetOrdinal(SQLiteDataReader sqlReader, string colName)
        {
            int tryRet = -1;

            try
            {
                tryRet = sqlReader.GetOrdinal(colName);
            }
            catch (Exception exc)
            {
            }

            return tryRet;
        }

        /// <summary>
        /// The negative check pairs with the -1 from SafeSQLGetOrdinal, so a missing column reads
        /// as null instead of going to the reader's indexer.
        /// </summary>
        private object SafeSQLOrdRead(SQLiteDataReader sqlReader, int ordinal)
        {
            // Ordinals are either wonkily calculated sometimes, or else the data is invalid for some reason.  Either way,
            // if we've negative - we frickin' AUGHHH

            if (ordinal < 0)
            {
                return null;
            }
            else
            {
                return sqlReader[ordinal];
            }
        }

        /// <summary>
        /// Worker-thread body. It runs the parse steps in sequence and finally clears the photo
        /// library status item.
        /// </summary>
        private void PhotosParseThreadStart()
        {
            // This early return leaves PhotosDBStatus and PhotoLibraryStatusItem as they are.
            if (!File.Exists(_photosDBPath))
            {
                // Something in our code is wild and this isn't working properly, but we don't know what.
                TorriVo.LogViewer.LogEvent((int)LogCategory.Critical, "PHOTOS PARSER: requested photos database doesn't exist");
                return;
            }

            try
            {
                LogViewer.LogEvent((int)LogCategory.Warning, "PHOTOS PARSER: getting photos from database (iOS5)");

                // Both start as null. albums stays null if BuildAlbums throws.
                Dictionary<long, MPPhotoImageInfo> photoInfos = null;
                Dictionary<long, MPPhotoAlbum> albums = null;

                string status = "Parsing Photos Database...";
                MPStatusManager.SimpleStatusBlock(status, delegate()
                {
                    // Must finish before BuildAlbums, because it sets foundRecordedVideos, which
                    // BuildAlbums reads.
                    photoInfos = BuildPhotosList();
                });

                string albumStatus = "Parsing Photo Albums...";
                MPStatusManager.SimpleStatusBlock(albumStatus, delegate()
                {
                    try
                    {
                        albums = BuildAlbums();
                    }
                    catch (Exception exc)
                    {
                        // The error is only shown in a message box. albums stays null, so nothing
                        // is published below.
                        System.Windows.MessageBox.Show("Error loading photo albums: " + exc.ToString());
                    }
                });

                // When albums is null, no collection is published and PhotosDBStatus is not set to
                // Loaded.
                if (albums != null)
                {
                    // Run before assets are added so that Photo Stream albums are renamed. It does
                    // not depend on album contents.
                    SetAlbumPrimaryKeyNames(ref albums);
                    AddAssetsToAlbums(ref photoInfos, ref albums);

                    // Must come after AddAssetsToAlbums. Before it, every album list is still
                    // empty and every album would be removed.
                    RemoveEmptyAlbums(ref albums);

                    IEDevicePhotoCollection photoCollection = new IEDevicePhotoCollection();
                    // Copies the dictionary values into new lists for the collection.
                    photoCollection.AllPhotoAlbums = new List<MPPhotoAlbum>(albums.Values);
                    photoCollection.AllPhotoImageInfos = new List<MPPhotoImageInfo>(photoInfos.Values);

                    photoCollection.SortPhotoAlbums();

                    // The collection is published before the status turns Loaded, and the photos
                    // root is refreshed last, so its children are rebuilt from the new data.
                    _deviceRootFSI.DeviceDatabaseManager.PhotoCollection = photoCollection;
                    _deviceRootFSI.DeviceDatabaseManager.PhotosDBStatus = IEDeviceDatabaseManager.DatabaseStatus.Loaded;

                    _deviceRootFSI.DeviceDatabaseManager.DeviceRootFSI.FSIPhotosRoot.RefreshChildren();
                }
            }
            catch (Exception parseExc)
            {
                // Any failure in the steps above is logged. The status item is still removed
                // below.
                LogViewer.LogEvent((int)LogCategory.Critical, parseExc.ToString());
            }

            MPStatusManager.RemoveItem(_deviceRootFSI.DeviceDatabaseManager.PhotoLibraryStatusItem);
            _deviceRootFSI.DeviceDatabaseManager.PhotoLibraryStatusItem = null;
        }

        /// <summary>
        /// Reads every ZGENERICASSET row into MPPhotoImageInfo objects keyed by _infoID. It returns
        /// an empty dictionary when no reader could be loaded.
        /// </summary>
        private Dictionary<long, MPPhotoImageInfo> BuildPhotosList()
        {
            SQLiteConnection sql_con = null;
            // LoadSQLiteReader hands back the connection through sql_con. That connection is
            // closed at the end of the non-null branch only.
            SQLiteDataReader sql_reader = ParserUtilities.LoadSQLiteReader(_photosDBPath, TABLE__ZGENERICASSET, ref sql_con);

            Dictionary<long, MPPhotoImageInfo> photoInfos = new Dictionary<long, MPPhotoImageInfo>();

            if (sql_reader != null)
            {
                // ZGENERICASSET Ordinals
                int ORDINAL__Z_PK = SafeSQLGetOrdinal(sql_reader, COL__Z_PK);
                int ORDINAL__ZHEIGHT = SafeSQLGetOrdinal(sql_reader, COL__ZHEIGHT);
                int ORDINAL__ZWIDTH = SafeSQLGetOrdinal(sql_reader, COL__ZWIDTH);
                int ORDINAL__ZDIRECTORY = SafeSQLGetOrdinal(sql_reader, COL__ZDIRECTORY);
                int ORDINAL__ZFILENAME = SafeSQLGetOrdinal(sql_reader, COL__ZFILENAME);
                int ORDINAL__ZTITLE = SafeSQLGetOrdinal(sql_reader, COL__ZTITLE);
                int ORDINAL__ZDATECREATED = SafeSQLGetOrdinal(sql_reader, COL__ZDATECREATED);
                int ORDINAL__ZTHUMBNAILINDEX = SafeSQLGetOrdinal(sql_reader, COL__ZTHUMBNAILINDEX);
                int ORDINAL__ZUNIFORMTYPEIDENTIFIER = SafeSQLGetOrdinal(sql_reader, COL__ZUNIFORMTYPEIDENTIFIER);
                int ORDINAL__ZORIENTATION = SafeSQLGetOrdinal(sql_reader, COL__ZORIENTATION);
                
                while (sql_reader.Read())
                {
                    // PK (aka. unique ID sent to Thumbnails.ithmb to fetch a thumbnail)
                    long collInfoID = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sql_reader, ORDINAL__Z_PK));

                    // Height/Width
                    int height = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sql_reader, ORDINAL__ZHEIGHT));
                    int width = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sql_reader, ORDINAL__ZWIDTH));
                    
                    // Directory/Filename
                    string directory = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sql_reader, ORDINAL__ZDIRECTORY));
                    string filename = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sql_reader, ORDINAL__ZFILENAME));
                    // Joins directory and filename into the asset's path on the device.
                    string path = IDPathInfo.UnixPathCombine(directory, filename);
                    
                    // ZTITLE
                    string info = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sql_reader, ORDINAL__ZTITLE));
                    
                    // Properties to use in the 'View As Details' mode
                    DateTime dateAdded = ParserUtilities.PolishSQLDate(SafeSQLOrdRead(sql_reader, ORDINAL__ZDATECREATED));
                    int thumbSlot = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sql_reader, ORDINAL__ZTHUMBNAILINDEX));
                    
                    string typeID = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sql_reader, ORDINAL__ZUNIFORMTYPEIDENTIFIER));
                    
                    // Used to make sure the rendered photo is in the correct orientation on the desktop
                    int orientation = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sql_reader, ORDINAL__ZORIENTATION));
                    // Rows with zero or negative height or width are skipped. Because
                    // AddAssetsToAlbums only links IDs present in photoInfos, such assets never
                    // appear in any album.
                    if (height > 0 && width > 0)
                    {
                        // Create our photo info object
                        MPPhotoImageInfo photoInfo = new MPPhotoImageInfo(_deviceRootFSI, collInfoID, height, width, dateAdded, path, info, thumbSlot, orientation, typeID);
                        // A later row with the same _infoID overwrites the earlier entry.
                        photoInfos[photoInfo._infoID] = photoInfo;
                        // The video check uses the _photoType that MPPhotoImageInfo derived. One
                        // video is enough to turn the flag on.
                        if (photoInfo._photoType == MPPhotoType.Video)
                        {
                            foundRecordedVideos = true;
                        }
                    }
                }

                // Close the connection
                sql_con.Close();
            }

            return photoInfos;
        }

        /// <summary>
        /// Example: a kind of 1551 returns Event, while 3571 is not matched and returns Generic.
        /// </summary>
        private MPPhotoAlbumType GetPhotoAlbumType(int fromKind)
        {
            switch (fromKind)
            {
                case ZKIND_CAMERA_ROLL:
                    return MPPhotoAlbumType.CameraRoll;
                case ZKIND_PHOTO_STREAM:
                    return MPPhotoAlbumType.PhotoStream;
                case ZKIND_EVENT:
                    return MPPhotoAlbumType.Event;
                case ZKIND_FACE:
                    return MPPhotoAlbumType.Face;
                default:
                    return MPPhotoAlbumType.Generic;
            }
        }

        /// <summary>
        /// Builds one album per ZGENERICALBUM row that ends up with a non-empty title. When
        /// foundRecordedVideos is set, it also adds a "Recorded Videos" album under key -1, even if
        /// the album table could not be read.
        /// </summary>
        private Dictionary<long, MPPhotoAlbum> BuildAlbums()
        {
            // Albums loading

            SQLiteConnection sql_con = null;
            SQLiteDataReader sql_reader = ParserUtilities.LoadSQLiteReader(_photosDBPath, TABLE__ZGENERICALBUM, ref sql_con);

            Dictionary<long, MPPhotoAlbum> albums = new Dictionary<long, MPPhotoAlbum>();

            if (sql_reader != null)
            {
                // ZGENERICALBUM Ordinals
                int ORDINAL__Z_PK = SafeSQLGetOrdinal(sql_reader, COL__Z_PK);
                int ORDINAL__Z_ENT = SafeSQLGetOrdinal(sql_reader, COL__Z_ENT);
                int ORDINAL__ZKIND = SafeSQLGetOrdinal(sql_reader, COL__ZKIND);
                int ORDINAL__ZTITLE = SafeSQLGetOrdinal(sql_reader, COL__ZTITLE);
                int ORDINAL__ZKEYASSET = SafeSQLGetOrdinal(sql_reader, COL__ZKEYASSET);

                while (sql_reader.Read())
                {
                    MPPhotoAlbum album = new MPPhotoAlbum(_deviceRootFSI.DeviceDatabaseManager);
                    album.albumID = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sql_reader, ORDINAL__Z_PK));
                    album.zEnt = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sql_reader, ORDINAL__Z_ENT));
                    album.zKind = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sql_reader, ORDINAL__ZKIND));
                    album.title = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sql_reader, ORDINAL__ZTITLE));
                    // The album type is decided from ZKIND before the title check below.
                    album.albumType = GetPhotoAlbumType(album.zKind);

                    // Camera-roll albums get a title that depends on whether the device has a
                    // camera. The stored ZTITLE is ignored, so these albums always pass the title
                    // check.
                    if (album.albumType == MPPhotoAlbumType.CameraRoll)
                    {
                        if (_deviceRootFSI.Device.DeviceHasCamera)
                        {
                            album.title = "Camera Roll";
                        }
                        else
                        {
                            album.title = "Saved Photos";
                        }
                    }

                    album.zKeyAsset = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sql_reader, ORDINAL__ZKEYASSET));

                    // Rows with a null or empty title are dropped here. SetAlbumPrimaryKeyNames
                    // cannot later rename them, because it only sees albums kept in this
                    // dictionary.
                    if (!String.IsNullOrEmpty(album.title))
                    {
                        albums[album.albumID] = album;
                    }
                }

                // Close the connection
                sql_con.Close();
            }

            // Key -1 is the key AddAssetsToAlbums uses for this album. The photoAlbumID > 0 check
            // there keeps join-table rows from ever targeting it.
            if (foundRecordedVideos)
            {
                MPPhotoAlbum album = new MPPhotoAlbum(_deviceRootFSI.DeviceDatabaseManager);
                album.title = "Recorded Videos";
                album.albumType = MPPhotoAlbumType.RecordedVideos;
                albums[-1L] = album;
            }

            return albums;
        }

        /// <summary>
        /// Fills each album's photoList from a join table whose name differs between database
        /// layouts. Four table and column pairs are tried in order, moving on whenever loading
        /// throws. The last attempt is not caught, so its exception reaches the catch in
        /// PhotosParseThreadStart and nothing is published.
        /// </summary>
        private void AddAssetsToAlbums(ref Dictionary<long, MPPhotoImageInfo> photoInfos, ref Dictionary<long, MPPhotoAlbum> albums)
        {
            SQLiteConnection sql_con = null;

            // These defaults match the first attempt, Z_6ASSETS.
            string albumsColumnName = COL__Z_6ALBUMS;
            string assetsColumnName = COL__Z_11ASSETS;
            SQLiteDataReader sql_reader = null;

            try
            {
                sql_reader = ParserUtilities.LoadSQLiteReader(_photosDBPath, TABLE__Z_6ASSETS, ref sql_con);
            }
            catch (Exception excep)
            {
                try
                {
                    sql_reader = ParserUtilities.LoadSQLiteReader(_photosDBPath, "Z_8ASSETS", ref sql_con);
                    // The column names are changed only after the load has succeeded, so they
                    // always belong to the table the reader came from.
                    albumsColumnName = "Z_8ALBUMS";
                    assetsColumnName = "Z_14ASSETS";
                }
                catch (Exception excep2)
                {
                    // Let's try one more time.
                    try
                    {
                        sql_reader = ParserUtilities.LoadSQLiteReader(_photosDBPath, COL__Z_11ASSETS, ref sql_con);
                        albumsColumnName = "Z_11ALBUMS";
                        assetsColumnName = "Z_17ASSETS";
                    }
                    catch (Exception excep3)
                    {
                        sql_reader = ParserUtilities.LoadSQLiteReader(_photosDBPath, "Z_16ASSETS", ref sql_con);
                         albumsColumnName = "Z_16ALBUMS";
                         assetsColumnName = "Z_23ASSETS";
                    }
                }
            }

            if (sql_reader != null)
            {
                // Z_6ASSETS Ordinals
                int ORDINAL__ALBUM_ID = SafeSQLGetOrdinal(sql_reader, albumsColumnName);
                int ORDINAL__ASSET_ID = SafeSQLGetOrdinal(sql_reader, assetsColumnName);

                while (sql_reader.Read())
                {
                    try
                    {
                        // Each row has its own try, so a bad row is logged at Debug level and the
                        // remaining rows are still processed.
                        long photoAlbumID = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sql_reader, ORDINAL__ALBUM_ID));
                        long photoCollInfoID = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sql_reader, ORDINAL__ASSET_ID));

                        // Ensure that we have a valid photo album with the desired ID and that we have a matching photoCollInfo with that ID
                        if (photoAlbumID > 0 && photoCollInfoID > 0 && albums.ContainsKey(photoAlbumID) && photoInfos.ContainsKey(photoCollInfoID))
                        {
                            // An asset may belong to several albums. A duplicate join row adds the
                            // same asset to an album twice, because List.Add does not check.
                            albums[photoAlbumID].photoList.Add(photoInfos[photoCollInfoID]);
                        }
                    }
                    catch (Exception excep)
                    {
                        LogViewer.LogEvent((int)LogCategory.Debug, excep.ToString());
                    }
                }

                // Close the connection
                sql_con.Close();
            }

            // Special case: if we found Videos in the library, we need to create a special 'Recorded Videos' album for them
            if (foundRecordedVideos)
            {
                // Videos are added to the synthetic album from photoInfos directly, not from the
                // join table. albums[-1L] exists because BuildAlbums created it under the same
                // flag.
                foreach (MPPhotoImageInfo photoInfo in photoInfos.Values)
                {
                    if (photoInfo._photoType == MPPhotoType.Video)
                    {
                        albums[-1L].photoList.Add(photoInfo);
                    }
                }
            }
        }

        /// <summary>
        /// Removes albums whose photoList is empty, including Recorded Videos, Camera Roll and
        /// Photo Stream.
        /// </summary>
        private void RemoveEmptyAlbums(ref Dictionary<long, MPPhotoAlbum> albums)
        {
            // This adjusts our albums list
            ArrayList keysToRemove = new ArrayList();
            // Keys are collected first because removing entries while enumerating a Dictionary
            // with foreach throws InvalidOperationException.
            foreach (KeyValuePair<long, MPPhotoAlbum> kvp in albums)
            {
                MPPhotoAlbum album = kvp.Value;
                if (album.photoList.Count == 0)
                {
                    keysToRemove.Add(kvp.Key);
                }
            }

            // This is required to eliminate the empty lists in the albums dictionary
            foreach (long keyToRemove in keysToRemove)
            {
                if (albums.ContainsKey(keyToRemove))
                {
                    albums.Remove(keyToRemove);
                }
            }
        }

        /// <summary>
        /// Builds a map from Z_PRIMARYKEY's Z_ENT to Z_NAME, then retitles and retypes albums whose
        /// entity name is "PhotoStreamAlbum". Example: a row (Z_ENT 7, Z_NAME "PhotoStreamAlbum")
        /// turns every album with zEnt 7 into "Photo Stream" of type PhotoStream. All other albums
        /// are left as they are.
        /// </summary>
        private void SetAlbumPrimaryKeyNames(ref Dictionary<long, MPPhotoAlbum> albums)
        {
            SQLiteConnection sql_con = null;
            SQLiteDataReader sql_reader = ParserUtilities.LoadSQLiteReader(_photosDBPath, TABLE__Z_PRIMARYKEY, ref sql_con);

            Dictionary<int, string> primaryKeyNameTable = new Dictionary<int, string>();
            if (sql_reader != null)
            {
                // Z_PRIMARYKEY Ordinals
                int ORDINAL__Z_NAME = SafeSQLGetOrdinal(sql_reader, COL__Z_NAME);
                int ORDINAL__Z_ENT = SafeSQLGetOrdinal(sql_reader, COL__Z_ENT);

                while (sql_reader.Read())
                {
                    // Z_NAME
                    string _Z_NAME = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sql_reader, ORDINAL__Z_NAME));

                    // Z_ENT
                    int _Z_ENT = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sql_reader, ORDINAL__Z_ENT));

                    // If Z_ENT values repeat, the last row read wins.
                    primaryKeyNameTable[_Z_ENT] = _Z_NAME;
                }

                // Close the connection
                sql_con.Close();
            }

            // Apply the special names for the special albums
            foreach (MPPhotoAlbum album in albums.Values)
            {
                if (primaryKeyNameTable.ContainsKey(album.zEnt))
                {
                    string albumZName = primaryKeyNameTable[album.zEnt];
                    if (albumZName == "PhotoStreamAlbum")
                    {
                        album.title = "Photo Stream";
                        album.albumType = MPPhotoAlbumType.PhotoStream;
                    }
                }
            }
        }
    }
}
