/*
 * Locates a device's or backup's Photos SQLite database, copies it and any WAL sidecar files into
 * the local cache, and exposes lookups over it. One constructor picks a device root and the other
 * a backup root, and that choice fixes which fetch routine the cached task runs and how
 * GetChildWithPath resolves paths. VerifyDatabase must run first, because it waits for that task
 * to set DBPath and then records which asset table the database holds. PrepareForAssets and
 * ThumbnailFormat fill per-instance caches on first use.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using iExplorer.Tasks;
using iExplorer.Utilities;
using System.Data.Common;

namespace iExplorer.File_System_Item.Photos
{
    public class PhotoDbReader
    {
        private const string DBRelativePath = "PhotoData/Photos.sqlite";

        public IEDeviceRootFSI DeviceRootFSI { get; }
        public IEBackupFSI BackupRootFSI { get; }
        public DictionaryCache Cache { get; } = new DictionaryCache();
        public string DBPath { get; private set; } = null;

        /// <summary>
        /// Sets only the device root, so BackupRootFSI stays null and GetChildWithPath resolves
        /// through the device media tree.
        /// </summary>
        public PhotoDbReader(IEDeviceRootFSI deviceRootFSI)
        {
            DeviceRootFSI = deviceRootFSI;
            CacheDatabaseTask = new IETask(FetchPhotosDBFromDevice, "Loading photos database");
        }

        /// <summary>
        /// Sets only the backup root, so DeviceRootFSI stays null and lookups go to the backup's
        /// CameraRollDomain.
        /// </summary>
        public PhotoDbReader(IEBackupFSI backupRootFSI)
        {
            BackupRootFSI = backupRootFSI;
            CacheDatabaseTask = new IETask(FetchPhotosDBFromBackup, "Loading photos database");
        }

        public virtual IETask CacheDatabaseTask { get; }

        private void FetchPhotosDBFromDevice()
        {
            var dbFSI = GetChildWithPath(DBRelativePath);
            if (dbFSI == null)
            {
                throw new IEException("Photos database not found");
            }

            var shmFSI = GetChildWithPath(DBRelativePath + "-" + "shm");
            var walFSI = GetChildWithPath(DBRelativePath + "-" + "wal");

            // The sidecars are cached in parallel with the database only when both exist;
            // otherwise only the main file is copied.
            if (shmFSI != null && walFSI != null)
            {
                Task.WaitAll(dbFSI.CacheFile(), shmFSI.CacheFile(), walFSI.CacheFile());
            }
            else
            {
                dbFSI.CacheFile().Wait();
            }

            // CachedFilePath is read only after the copy waits, so a missing local file means the
            // copy failed.
            var dbPath = dbFSI.CachedFilePath;
            if (!File.Exists(dbPath))
            {
                throw new IEException("Photos database failed to load");
            }

            try
            {
                // SQLite finds the WAL sidecars by appending "-shm" and "-wal" to the database
                // path, so a sidecar cached under another name is moved beside the copy, replacing
                // any stale file there.
                if (File.Exists(shmFSI?.CachedFilePath))
                {
                    string expectedShmPath = dbPath + "-" + "shm";
                    if (expectedShmPath != shmFSI.CachedFilePath)
                    {
                        if (File.Exists(expectedShmPath))
                        {
                            File.Delete(expectedShmPath);
                        }
                        File.Move(shmFSI.CachedFilePath, expectedShmPath);
                    }
                }

                if (File.Exists(walFSI?.CachedFilePath))
                {
                    string expectedWalPath = dbPath + "-" + "wal";
                    if (expectedWalPath != walFSI.CachedFilePath)
                    {
                        if (File.Exists(expectedWalPath))
                        {
                            File.Delete(expectedWalPath);
                        }
                        File.Move(walFSI.CachedFilePath, expectedWalPath);
                    }
                }
            }
            catch
            {
            }

            // DBPath is assigned last, after the sidecars sit beside the database, so a set DBPath
            // means the files are ready to open.
            DBPath = dbPath;
        }

        /// <summary>
        /// Unlike the device fetch, a missing or failed database is not an error here and simply
        /// leaves DBPath null.
        /// </summary>
        private void FetchPhotosDBFromBackup()
        {
            var dbFSI = GetChildWithPath(DBRelativePath);
            if (dbFSI != null)
            {
                dbFSI.CacheFile().Wait();

                var dbPath = dbFSI.CachedFilePath;
                if (File.Exists(dbPath))
                {
                    DBPath = dbPath;
                }
            }
        }

        public string AssetTableName { get; private set; }
        
        public void VerifyDatabase()
        {
            // Blocks until the fetch chosen by the constructor finishes, so DBPath is final before
            // the connection string is built.
            CacheDatabaseTask.StartAndWait(false);

            string connString = SQLiteHelper.GetPooledROConnString(DBPath);
            using (var conn = new SQLiteConnection(connString))
            {
                conn.Open();

                // ZASSET is tested first, so a database holding both tables reports ZASSET.
                if (SQLiteHelper.TableExists("ZASSET", conn))
                {
                    AssetTableName = "ZASSET";
                }
                else if (SQLiteHelper.TableExists("ZGENERICASSET", conn))
                {
                    AssetTableName = "ZGENERICASSET";
                }
                else
                {
                    throw new IEException("The database does not have a photos table.");
                }
            }
        }

        /// <summary>
        /// Runs its query at most once per reader: a non-null CloudAssetsByMasterId marks the work
        /// done.
        /// </summary>
        public void PrepareForAssets(SQLiteConnection conn)
        {
            if (CloudAssetsByMasterId != null)
            {
                return;
            }

            if (SQLiteHelper.TableExists("ZCLOUDMASTER", conn))
            {
                // ToDictionary throws if two rows share a Z_PK or a Z_PK is null, and the
                // exception leaves the property null, so a later call tries again.
                CloudAssetsByMasterId = new Dictionary<long?, PhotosTables.CloudMaster>(
                    SQLiteHelper.ReadTableToList<PhotosTables.CloudMaster>(conn).ToDictionary(r => r.Z_PK, r => r));
            }
            else
            {
                // An empty dictionary, not null, is stored when the table is absent, so later
                // calls still return early.
                CloudAssetsByMasterId = new Dictionary<long?, PhotosTables.CloudMaster>();
            }
        }

        public Dictionary<long?, PhotosTables.CloudMaster> CloudAssetsByMasterId { get; set; } = null;

        public FileSystemItem FindAssetFSI(string path)
        {
            return path == null ? null : GetChildWithPath(path);
        }

        public FileSystemItem FindThumbnailFSI(string path)
        {
            // With path "a/b" and format "F", the lookup is "/PhotoData/Thumbnails/V2/a/b/F.JPG";
            // the property's second read is answered from the cache.
            return path == null || ThumbnailFormat == null ? null 
                : GetChildWithPath("/PhotoData/Thumbnails/V2/" + path + "/" + ThumbnailFormat + ".JPG");
        }

        public string ThumbnailFormat
        {
            get
            {
                string cacheKey = "iExplorer.File_System_Item.Photos.PhotoDbReader.ThumbnailFormat";
                // Contains is checked rather than a null result, so a stored null is also a cached
                // answer and the lookups are not repeated.
                if (Cache.Contains(cacheKey))
                {
                    return Cache.Retrieve<string>(cacheKey);
                }

                if (GetChildWithPath("/PhotoData/Thumbnails/V2") == null)
                {
                    Cache.Store(cacheKey, null);
                    return null;
                }

                var fsi = GetChildWithPath("/PhotoData/Thumbnails/thumbnailConfiguration");
                // The configuration file is read from its cached local path; when there is none,
                // the format is recorded as null.
                var path = fsi?.CachedFilePath;
                if (path == null)
                {
                    Cache.Store(cacheKey, null);
                    return null;
                }

                string plistContents = null;
                using (var reader = new StringReader(PropertyListUtils.GetPListContentsAsXML(path)))
                {
                    var values = xdict.open(reader).toDictionary();
                    if (values.ContainsKey("PLThumbnailManagerThumbnailFormatKey"))
                    {
                        // The cast throws if the plist holds a non-string value under this key.
                        plistContents = (string) values["PLThumbnailManagerThumbnailFormatKey"];
                    }
                }

                Cache.Store(cacheKey, plistContents);

                return plistContents;
            }
        }

        /// <summary>
        /// The device root takes precedence. A backup maps the path under "Media/", for example
        /// DBRelativePath becomes "Media/PhotoData/Photos.sqlite" in the CameraRollDomain. With
        /// neither root set, the result is null.
        /// </summary>
        public FileSystemItem GetChildWithPath(string path)
        {
            return DeviceRootFSI != null
                   ? DeviceRootFSI.FSIMedia.ChildWithPath(path)
                   : BackupRootFSI?.fsi_BackupExplorer.GetBackupPathFSI("CameraRollDomain", "Media/" + path);
        }

        /// <summary>
        /// Verified lookup for finding asset x album FSI given asset x FSI.
        /// </summary>
        public static List<string[]> AssetXAlbumLookup = new List<string[]>
        {
            new[] { "Z_26ASSETS", "Z_26ALBUMS", "Z_3ASSETS" },
            new[] { "Z_26ASSETS", "Z_26ALBUMS", "Z_34ASSETS" },
            new[] { "Z_25ASSETS", "Z_25ALBUMS", "Z_33ASSETS" },
            new[] { "Z_23ASSETS", "Z_23ALBUMS", "Z_30ASSETS" },
            new[] { "Z_20ASSETS", "Z_20ALBUMS", "Z_27ASSETS" },
            new[] { "Z_19ASSETS", "Z_19ALBUMS", "Z_26ASSETS" },
            new[] { "Z_18ASSETS", "Z_18ALBUMS", "Z_25ASSETS" },
            new[] { "Z_15ASSETS", "Z_15ALBUMS", "Z_22ASSETS" },
            new[] { "Z_17ASSETS", "Z_17ALBUMS", "Z_24ASSETS" },
            new[] { "Z_16ASSETS", "Z_16ALBUMS", "Z_23ASSETS" },
            new[] { "Z_11ASSETS", "Z_11ALBUMS", "Z_17ASSETS" },
            new[] { "Z_8ASSETS", "Z_8ALBUMS", "Z_14ASSETS" },
            new[] { "Z_6ASSETS", "Z_6ALBUMS", "Z_11ASSETS" }
        };
    }
}
