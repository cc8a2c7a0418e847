/*
 * Reads the device's Photos.sqlite into a photo collection for the device database manager. Start
 * caches the database locally with its -shm and -wal companions, places the companions next to the
 * cached copy, then runs ParsePhotos. ParsePhotos goes through a fixed sequence: cloud file names,
 * asset rows, album rows, album renames from Z_PRIMARYKEY, album membership and removal of empty
 * albums. It then publishes a sorted IEDevicePhotoCollection. The order matters because
 * BuildPhotosList sets foundRecordedVideos, which BuildAlbums and AddAssetsToAlbums read. The
 * added Camera Roll and Recorded Videos albums use negative keys, which the membership-table pass
 * never accepts.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using SharpRaven.Data;
using iExplorer.Utilities;
using ParserUtilities = iExplorer.Utilities.ParserUtilities;

namespace iExplorer
{
	public sealed class MPPhotosParseriOS5 : MPPhotosParserBase
	{
		#region Constants

		private const int ZKIND_FACE = 15;

		private const int ZKIND_CAMERA_ROLL = 1000;

		private const int ZKIND_EVENT = 1551;

		// iTunes Sync - 3571
		// OTA Restore - 3572
		// Files System Import - 3573
		private const int ZKIND_PROGRESS_SYNC = 3571;
		private const int ZKIND_PROGRESS_OTA_RESTORE = 3572;
		private const int ZKIND_PROGRESS_FS_IMPORT = 3573;
		// Photo Stream - 1602
		private const int ZKIND_PHOTO_STREAM = 1602;

		private const string THUMBNAILS_PATH = "PhotoData/Thumbnails/120x120.ithmb";

		// Tables
		private const string TABLE__ZGENERICASSET = "ZGENERICASSET";
		private const string TABLE__ZGENERICALBUM = "ZGENERICALBUM";
		private const string TABLE__Z_6ASSETS = "Z_6ASSETS";
		private const string TABLE__Z_PRIMARYKEY = "Z_PRIMARYKEY";
		private const string TABLE__ZADDITIONALASSETATTRIBUTES = "ZADDITIONALASSETATTRIBUTES";

		// Photo Row Columns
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
		private const string COL__ZUUID = "ZUUID";

		// Album Row Columns
		private const string COL__Z_ENT = "Z_ENT";
		private const string COL__ZKIND = "ZKIND";
		private const string COL__ZKEYASSET = "ZKEYASSET";
		private const string COL__Z_6ALBUMS = "Z_6ALBUMS";
		private const string COL__Z_11ASSETS = "Z_11ASSETS";
		private const string COL__Z_NAME = "Z_NAME";

		#endregion

		/// <summary>
		/// Set by BuildPhotosList when any asset is a video, and read afterwards by BuildAlbums and
		/// AddAssetsToAlbums. It must therefore be set before albums are built.
		/// </summary>
		private bool foundRecordedVideos = false;

		public MPPhotosParseriOS5(IEDeviceRootFSI devRootFSI)
		{
			_deviceRootFSI = devRootFSI;
		}

		public bool Start()
		{
			string photosDBPath = "PhotoData/Photos.sqlite";
			string photosDBShmPath = photosDBPath + "-shm";
			string photosDBWalPath = photosDBPath + "-wal";

			FileSystemItem photosSQLite = _deviceRootFSI.FSIMedia.ChildWithPath(photosDBPath);
			FileSystemItem photosSQLiteShm = _deviceRootFSI.FSIMedia.ChildWithPath(photosDBShmPath);
			FileSystemItem photosSQLiteWal = _deviceRootFSI.FSIMedia.ChildWithPath(photosDBWalPath);
			// Blocks until the file is copied locally. A missing database item leaves
			// cachedPhotosDB null, and Start returns false.
			photosSQLite?.CacheFile().Wait();

			string cachedPhotosDB = photosSQLite?.CachedFilePath;
			if (!(cachedPhotosDB != null && File.Exists(cachedPhotosDB)))
			{
				return false;
			}

			// Companions are only brought over when both exist on the device; otherwise the cached
			// database is opened on its own.
			if (photosSQLiteShm != null && photosSQLiteWal != null)
			{
				photosSQLiteShm.CacheFile().Wait();
				photosSQLiteWal.CacheFile().Wait();

				string cachedShmPath = photosSQLiteShm.CachedFilePath;
				string cachedWalPath = photosSQLiteWal.CachedFilePath;

				// Needed to be able to start working quickly. Editing/deleting photos in WAL will corrupt the DB
				if (File.Exists(cachedShmPath))
				{
					// The move happens only when no file of that name already sits next to the
					// cached database, because File.Move fails when the target exists.
					if (!File.Exists(cachedPhotosDB + "-shm"))
					{
						File.Move(cachedShmPath, cachedPhotosDB + "-shm");
					}
				}
				if (File.Exists(cachedWalPath))
				{
					if (!File.Exists(cachedPhotosDB + "-wal"))
					{
						File.Move(cachedWalPath, cachedPhotosDB + "-wal");
					}
				}
			}

			// Every later helper opens the database through _photosDBPath, so it must be set
			// before ParsePhotos runs.
			_photosDBPath = cachedPhotosDB;
			// Start reports true once the database file is in place; the result of ParsePhotos is
			// not read here.
			ParsePhotos();
			return true;
		}

		#region Core Methods

		/// <summary>
		/// Returns -1 when GetOrdinal throws for a missing column, so schemas without a given
		/// column still parse and that value simply reads as absent.
		/// </summary>
		private int SafeSQLGetOrdinal(SQLiteDataReader sqlReader, string colName)
		{
			int ordinal = -1;
			try
			{
				ordinal = sqlReader.GetOrdinal(colName);
			}

			catch (Exception) { }

			return ordinal;
		}

		/// <summary>
		/// A negative ordinal yields null instead of indexing the reader, and null is what the
		/// conversion helpers receive for missing columns.
		/// </summary>
		private object SafeSQLOrdRead(SQLiteDataReader sqlReader, int ordinal)
		{
			if (ordinal < 0)
			{
				return null;
			}

			return sqlReader[ordinal];
		}

		/// <summary>
		/// Maps each asset UUID to its original file name from the cloud tables. The map is empty
		/// when either table is absent, and for a repeated UUID the last row read wins.
		/// </summary>
		private Dictionary<string, string> GetCloudPhotoNames()
		{
			Dictionary<string, string> cloudPhotoNames = new Dictionary<string, string>();

			string cloudPhotoSQLQuery = @"SELECT cr.ZASSETUUID, ZORIGINALFILENAME
                             FROM ZCLOUDMASTER cm
                             INNER JOIN ZCLOUDRESOURCE cr ON cm.Z_PK = cr.ZCLOUDMASTER ";

			using (var cnn = new SQLiteConnection(ParserUtilities.SqliteConnectionString(_photosDBPath)))
			{
				cnn.Open();

				// safety check on existence of tables in DB
				if (!(SQLiteHelper.TableExists("ZCLOUDMASTER", cnn) && SQLiteHelper.TableExists("ZCLOUDRESOURCE", cnn)))
				{
					return cloudPhotoNames;
				}

				using (var cmd = new SQLiteCommand(cloudPhotoSQLQuery, cnn))
				using (SQLiteDataReader sqlitePhotoReader = cmd.ExecuteReader())
				{
					while (sqlitePhotoReader.Read())
					{
						string name = ParserUtilities.ConvertSQLToString(sqlitePhotoReader["ZORIGINALFILENAME"]);
						string uuid = ParserUtilities.ConvertSQLToString(sqlitePhotoReader["ZASSETUUID"]);

						cloudPhotoNames[uuid] = name;
					}
				}
			}

			return cloudPhotoNames;
		}

		/// <summary>
		/// Returns false without touching the collection if the database file is gone or any step
		/// throws. Exceptions are sent to BugTracker; album-loading failures are caught and
		/// reported on their own before the outer handler.
		/// </summary>
		private async Task<bool> ParsePhotos()
		{
			if (!File.Exists(_photosDBPath))
			{
				return false;
			}

			try
			{
				Dictionary<long, MPPhotoImageInfo> photoInfos = null;
				Dictionary<long, MPPhotoAlbum> albums = null;

				var cloudPhotoNames = GetCloudPhotoNames();

				// Get photos.
				photoInfos = BuildPhotosList(cloudPhotoNames);

				// Get albums.
				try
				{
					albums = BuildAlbums();
				}
				catch (Exception ex)
				{
					BugTracker.CaptureException(ex, ErrorLevel.Error);
					return false;
				}

				if (albums != null)
				{
					// Get album primary key names.
					SetAlbumPrimaryKeyNames(ref albums);

					// Fill albums with IDs
					AddAssetsToAlbums(ref photoInfos, ref albums);

					// Remove empty albums.
					RemoveEmptyAlbums(ref albums);

					IEDevicePhotoCollection collection = new IEDevicePhotoCollection();
					// The collection gets new lists built from the dictionary values, so later
					// changes to the dictionaries do not affect it.
					collection.AllPhotoAlbums = new List<MPPhotoAlbum>(albums.Values);
					collection.AllPhotoImageInfos = new List<MPPhotoImageInfo>(photoInfos.Values);
					collection.SortPhotoAlbums();

					this._deviceRootFSI.DeviceDatabaseManager.PhotoCollection = collection;
				}
			}
			catch (Exception ex)
			{
				BugTracker.CaptureException(ex, ErrorLevel.Error);
				return false;
			}

			return true;
		}

		/// <summary>
		/// Builds a map from Z_PK to photo info, keeping only rows with positive width and height.
		/// Cloud names are attached when the row's UUID is known. Rows sharing a Z_PK keep the last
		/// one read.
		/// </summary>
		private Dictionary<long, MPPhotoImageInfo> BuildPhotosList(Dictionary<string, string> cloudPhotoNames)
		{
			// Read once and passed to every photo, since all assets share the same thumbnail
			// layout.
			string thumbnailFormat = GetThumbnailFormat();

			SQLiteConnection conn = null;
			var sqlReader = ParserUtilities.LoadSQLiteReader(_photosDBPath, TABLE__ZGENERICASSET, ref conn);
			var photosList = new Dictionary<long, MPPhotoImageInfo>();

			if (sqlReader != null)
			{
				// Our ordinals for columns
				int ordZ_PK = SafeSQLGetOrdinal(sqlReader, COL__Z_PK);
				int ordZHeight = SafeSQLGetOrdinal(sqlReader, COL__ZHEIGHT);
				int ordZWidth = SafeSQLGetOrdinal(sqlReader, COL__ZWIDTH);
				int ordZDirectory = SafeSQLGetOrdinal(sqlReader, COL__ZDIRECTORY);
				int ordZFilename = SafeSQLGetOrdinal(sqlReader, COL__ZFILENAME);
				int ordZTitle = SafeSQLGetOrdinal(sqlReader, COL__ZTITLE);
				int ordZDateCreated = SafeSQLGetOrdinal(sqlReader, COL__ZDATECREATED);
				int ordZThumbnailIndex = SafeSQLGetOrdinal(sqlReader, COL__ZTHUMBNAILINDEX);
				int ordZUniformTypeID = SafeSQLGetOrdinal(sqlReader, COL__ZUNIFORMTYPEIDENTIFIER);
				int ordZOrientation = SafeSQLGetOrdinal(sqlReader, COL__ZORIENTATION);
				int ordZuuid = SafeSQLGetOrdinal(sqlReader, COL__ZUUID);

				while (sqlReader.Read())
				{
					long z_pk = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, ordZ_PK));
					int zHeight = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sqlReader, ordZHeight));
					int zWidth = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sqlReader, ordZWidth));
					string zDirectory = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader, ordZDirectory));
					string zFilename = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader, ordZFilename));
					string fullPhotoPath = Ext.UriCombine(zDirectory, zFilename);
					string zTitle = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader, ordZTitle));
					DateTime zDateCreated = sqlReader.SafeGetDate(ordZDateCreated);
					int zThumbnailIndex = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sqlReader, ordZThumbnailIndex));
					string zUniformTypeId = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader, ordZUniformTypeID));
					int zOrientation = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sqlReader, ordZOrientation));
					string uuid = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader, ordZuuid));
					// A row with zero or negative height or width, e.g. 0 x 480, is dropped, so
					// album links to it are ignored later.
					if (zHeight <= 0 || zWidth <= 0)
					{
						continue;
					}

					MPPhotoImageInfo imageInfo = new MPPhotoImageInfo(this._deviceRootFSI, z_pk, zHeight, zWidth, zDateCreated, fullPhotoPath,
						zTitle, zThumbnailIndex, zOrientation, zUniformTypeId, thumbnailFormat);

					if (!string.IsNullOrEmpty(uuid) && cloudPhotoNames.ContainsKey(uuid))
					{
						imageInfo.OriginalFileName = cloudPhotoNames[uuid];
						imageInfo.IsCloudAsset = true;
					}

					photosList[imageInfo._infoID] = imageInfo;

					// A single video anywhere in the table is enough to create the Recorded Videos
					// album.
					if (imageInfo._photoType == MPPhotoType.Video)
					{
						this.foundRecordedVideos = true;
					}
				}
				conn.Close();
			}

			return photosList;
		}

		/// <summary>
		/// Reads the thumbnail format name from the device's thumbnail configuration. It returns
		/// null when the V2 folder, the configuration file, its cached path or the format key is
		/// missing, and no thumbnail paths are built in that case.
		/// </summary>
		private string GetThumbnailFormat()
		{
			var thumbnailsDir = _deviceRootFSI.FSIMedia.ChildWithPath("/PhotoData/Thumbnails/V2");
			if (thumbnailsDir == null)
			{
				return null;
			}

			var thumbnailConfigFSI = _deviceRootFSI.FSIMedia.ChildWithPath("/PhotoData/Thumbnails/thumbnailConfiguration");
			if (thumbnailConfigFSI == null)
			{
				return null;
			}

			string thumbnailConfigCachedPath = thumbnailConfigFSI.CachedFilePath;
			if (thumbnailConfigCachedPath == null)
			{
				return null;
			}

			string thumbnailFormat = null;
			using (StringReader stringReader = new StringReader(PropertyListUtils.GetPListContentsAsXML(thumbnailConfigCachedPath)))
			{
				// The property list is converted to XML text, then parsed into a dictionary to
				// look up the format key.
				var dict = xdict.open(stringReader).toDictionary();
				if (dict.ContainsKey("PLThumbnailManagerThumbnailFormatKey"))
				{
					thumbnailFormat = (string)dict["PLThumbnailManagerThumbnailFormatKey"];
				}
			}

			return thumbnailFormat;
		}

		/// <summary>
		/// Translates an album row's ZKIND into an album type; any kind not listed becomes Generic.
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
		/// Negative keys for the added albums, kept apart from the positive album IDs that
		/// AddAssetsToAlbums accepts from the membership table.
		/// </summary>
		private const int CameraRollAlbumID = -1;
		private const int RecordedVideosAlbumID = -2;

		private Dictionary<long, MPPhotoAlbum> BuildAlbums()
		{
			SQLiteConnection conn = null;
			var sqlReader = ParserUtilities.LoadSQLiteReader(_photosDBPath, TABLE__ZGENERICALBUM, ref conn);
			var albumsList = new Dictionary<long, MPPhotoAlbum>();
			bool didFindCameraRoll = false;
			// The camera roll album's title depends on whether the device has a camera.
			string cameraRollAlbumTitle = this._deviceRootFSI.Device.DeviceHasCamera ? "Camera Roll" : "Saved Photos";
			if (sqlReader != null)
			{
				// Our ordinals for columns.
				int ordZ_PK = SafeSQLGetOrdinal(sqlReader, COL__Z_PK);
				int ordZEnt = SafeSQLGetOrdinal(sqlReader, COL__Z_ENT);
				int ordZKind = SafeSQLGetOrdinal(sqlReader, COL__ZKIND);
				int ordZTitle = SafeSQLGetOrdinal(sqlReader, COL__ZTITLE);
				int ordZKeyAsset = SafeSQLGetOrdinal(sqlReader, COL__ZKEYASSET);

				while (sqlReader.Read())
				{
					MPPhotoAlbum newAlbum = new MPPhotoAlbum(this._deviceRootFSI.DeviceDatabaseManager);
					newAlbum.albumID = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, ordZ_PK));
					newAlbum.zEnt = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sqlReader, ordZEnt));
					newAlbum.zKind = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sqlReader, ordZKind));
					newAlbum.title = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader, ordZTitle));
					newAlbum.albumType = GetPhotoAlbumType(newAlbum.zKind);

					// A camera roll row always takes the device-dependent title, whatever ZTITLE
					// holds.
					if (newAlbum.albumType == MPPhotoAlbumType.CameraRoll)
					{
						newAlbum.title = cameraRollAlbumTitle;
						didFindCameraRoll = true;
					}

					newAlbum.zKeyAsset = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sqlReader, ordZKeyAsset));
					// Albums with a null or empty title are left out, so their membership rows
					// later find no album. Camera roll rows always pass because their title was
					// just set.
					if (!string.IsNullOrEmpty(newAlbum.title))
					{
						albumsList[newAlbum.albumID] = newAlbum;
					}
				}
				conn.Close();
			}

			// In case we don't have a CameraRoll album already (stock apps don't put photos taken into an album)
			if (!didFindCameraRoll)
			{
				MPPhotoAlbum newAlbum = new MPPhotoAlbum(this._deviceRootFSI.DeviceDatabaseManager);
				newAlbum.title = cameraRollAlbumTitle;
				newAlbum.albumType = MPPhotoAlbumType.CameraRoll;
				albumsList[CameraRollAlbumID] = newAlbum;
			}

			// Add Recorded Videos album if we have videos.
			if (foundRecordedVideos)
			{
				MPPhotoAlbum newAlbum = new MPPhotoAlbum(this._deviceRootFSI.DeviceDatabaseManager);
				newAlbum.title = "Recorded Videos";
				newAlbum.albumType = MPPhotoAlbumType.RecordedVideos;
				albumsList[RecordedVideosAlbumID] = newAlbum;
			}

			return albumsList;
		}

		/// <summary>
		/// Fills photoList of each album from the membership table, then adds photos to the two
		/// added albums by their own rules. The dictionaries are changed in place.
		/// </summary>
		private void AddAssetsToAlbums(ref Dictionary<long, MPPhotoImageInfo> photoInfos, ref Dictionary<long, MPPhotoAlbum> albums)
		{
			List<string[]> headerNames = new List<string[]>();

			// First value is the Assets table
			// Second value is the Albums table
			// Third value the "assets" equivalent to Z_11ASSETS in the album table
			headerNames.Add(new string[] {"Z_20ASSETS", "Z_20ALBUMS", "Z_27ASSETS"});
			headerNames.Add(new string[] {"Z_19ASSETS", "Z_19ALBUMS", "Z_26ASSETS"});
			headerNames.Add(new string[] {"Z_18ASSETS", "Z_18ALBUMS", "Z_25ASSETS"});
			headerNames.Add(new string[] {"Z_15ASSETS", "Z_15ALBUMS", "Z_22ASSETS"});
			headerNames.Add(new string[] {"Z_17ASSETS", "Z_17ALBUMS", "Z_24ASSETS"});
			headerNames.Add(new string[] {"Z_16ASSETS", "Z_16ALBUMS", "Z_23ASSETS"});
			headerNames.Add(new string[] {"Z_11ASSETS", "Z_11ALBUMS", "Z_17ASSETS"});
			headerNames.Add(new string[] {"Z_8ASSETS", "Z_8ALBUMS", "Z_14ASSETS"});
			headerNames.Add(new string[] { TABLE__Z_6ASSETS, "Z_6ALBUMS", "Z_11ASSETS" });

			using (SQLiteConnection cnn = new SQLiteConnection(ParserUtilities.SqliteConnectionString(_photosDBPath)))
			{
				cnn.Open();

				// Determine proper columns/tables to get the data from.
				string assetTableName = null;
				string albumColName = null;
				string assetsColName = null;

				// headerNames is tried in list order and the first table that exists decides all
				// three names, so list order matters when several exist.
				foreach (string[] table in headerNames)
				{
					if (SQLiteHelper.TableExists(table[0], cnn))
					{
						assetTableName = table[0];
						albumColName = table[1];
						assetsColName = table[2];
						break;
					}
				}

				// SQLite this thing up
				using (SQLiteCommand cmd = new SQLiteCommand("SELECT * FROM " + assetTableName, cnn))
				using (SQLiteDataReader reader = cmd.ExecuteReader())
				{
					// Start pulling data in
					while (reader.Read())
					{
						long albumId = ParserUtilities.PolishRawSQLLong(reader[albumColName]);
						long photoId = ParserUtilities.PolishRawSQLLong(reader[assetsColName]);

						// Add photo to proper album
						if (albumId > 0 && albums.ContainsKey(albumId) && photoId > 0 && photoInfos.ContainsKey(photoId))
						{
							albums[albumId].photoList.Add(photoInfos[photoId]);
						}
					}
				}
			}

			// This is here to fix a crash for when iTunes doesn't sync Normal Pictures.  They remain in the
			// database but nowhere else.  iOS can clean them up if it wants but iTunes completely overwrites
			// the photo cache and the SQLite.  So fudge it so they show up.
			if (albums.ContainsKey(CameraRollAlbumID))
			{
				foreach (MPPhotoImageInfo photoInfo in photoInfos.Values)
				{
					if (photoInfo._pathOnDevice.Contains("DCIM"))
					{
						albums[CameraRollAlbumID].photoList.Add(photoInfo);
					}
				}
			}

			// Add analyzed video photos to "Recorded Videos" album if there are albums
			if (foundRecordedVideos)
			{
				// The Recorded Videos album is sure to exist here because BuildAlbums created it
				// under the same flag.
				foreach (MPPhotoImageInfo photoInfo in photoInfos.Values)
				{
					if (photoInfo._photoType == MPPhotoType.Video)
					{
						albums[RecordedVideosAlbumID].photoList.Add(photoInfo);
					}
				}
			}
		}

		/// <summary>
		/// Runs after all filling, so an added album with no matches is removed too, e.g. Camera
		/// Roll when no path contains "DCIM".
		/// </summary>
		private void RemoveEmptyAlbums(ref Dictionary<long, MPPhotoAlbum> albums)
		{
			// Save the keys to remove first (foreach errors out if you remove in-loop).
			System.Collections.ArrayList keysToRemove = new System.Collections.ArrayList();
			foreach (KeyValuePair<long, MPPhotoAlbum> entry in albums)
			{
				if (entry.Value.photoList.Count == 0)
				{
					keysToRemove.Add(entry.Key);
				}
			}

			// Remove 0 count albums.
			foreach (long key in keysToRemove)
			{
				if (albums.ContainsKey(key))
				{
					albums.Remove(key);
				}
			}
		}

		/// <summary>
		/// Loads Z_PRIMARYKEY as a map from Z_ENT to Z_NAME; for a repeated Z_ENT the last row
		/// wins. Any album whose zEnt maps to "PhotoStreamAlbum" is renamed "Photo Stream" and
		/// retyped, overriding its ZKIND-based type.
		/// </summary>
		private void SetAlbumPrimaryKeyNames(ref Dictionary<long, MPPhotoAlbum> albums)
		{
			// Load up our Z_PrimaryKey data.
			SQLiteConnection conn = null;
			var sqlReader = ParserUtilities.LoadSQLiteReader(_photosDBPath, TABLE__Z_PRIMARYKEY, ref conn);
			var primaryKeys = new Dictionary<int, string>();
			if (sqlReader != null)
			{
				// Our ordinals for columns.
				int ordZName = SafeSQLGetOrdinal(sqlReader, COL__Z_NAME);
				int ordZEnt = SafeSQLGetOrdinal(sqlReader, COL__Z_ENT);

				while (sqlReader.Read())
				{
					string zName = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader, ordZName));
					int zEnt = ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sqlReader, ordZEnt));
					primaryKeys[zEnt] = zName;
				}
				conn.Close();
			}

			// Find album entry key and set the name.
			foreach (MPPhotoAlbum album in albums.Values)
			{
				if (primaryKeys.ContainsKey(album.zEnt) && primaryKeys[album.zEnt] == "PhotoStreamAlbum")
				{
					album.title = "Photo Stream";
					album.albumType = MPPhotoAlbumType.PhotoStream;
				}
			}
		}

		#endregion
	}
}
