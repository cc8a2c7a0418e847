/*
 * Reads an iOS 5 media library SQLite file on a background thread and loads its tracks, playlists
 * and artwork records into the parent manager's media collection. GetRawLibraryItems first builds
 * _libraryDict from the item table, keyed by item PID. Each GetItem* and location method then
 * opens one lookup table and fills fields on those same track objects, so they depend on that
 * dictionary and on each other's order. Ringtones, voice memos and purchases from other parsers
 * are merged in, and playlists come from the container tables. A finally block marks the library
 * loaded and notifies the manager even when parsing fails.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Threading;
using System.Data.SQLite;
using System.Windows.Threading;

using Selmelin;

using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// Each instance parses one library file. The track dictionary it fills is shared by every
	/// reader method, and at the end the categoryPlaylists list is handed by reference to the media
	/// collection.
	/// </summary>
	internal sealed class MPMediaLibraryParseriOS5 : MPMediaLibraryParserBase
	{
		#region Constants
		/// <summary>
		/// Values of the item_extra media_kind column that GetItemExtras maps to track types. Any
		/// other value falls to the switch's default branch, where only the iTunes U flag can set a
		/// type.
		/// </summary>
		const int IOS5_MEDIA_TYPE__SONG = 1;
		const int IOS5_MEDIA_TYPE__MOVIE = 2;
		const int IOS5_MEDIA_TYPE__PODCAST = 4;
		const int IOS5_MEDIA_TYPE__VIDEO_PODCAST = 6;
		const int IOS5_MEDIA_TYPE__AUDIO_BOOK = 8;
		const int IOS5_MEDIA_TYPE__MUSIC_VIDEO = 33;
		const int IOS5_MEDIA_TYPE__TV_SHOW = 64;

		// Tables
		const string TABLE__ITEM = "item";
		const string TABLE__ITEM_ARTIST = "item_artist";
		const string TABLE__ALBUM = "album";
		const string TABLE__COMPOSER = "composer";
		const string TABLE__GENRE = "genre";
		const string TABLE__LOCATION_KIND = "location_kind";
		const string TABLE__LYRICS = "lyrics";
		const string TABLE__BASE_LOCATION = "base_location";
		const string TABLE__ITEM_STATS = "item_stats";
		const string TABLE__ITEM_EXTRA = "item_extra";
		const string TABLE__ARTWORK_INFO = "artwork_info";
		const string TABLE__CONTAINER = "container";
		const string TABLE__CONTAINER_ITEMS = "container_items";
		const string TABLE__DB_INFO = "db_info";

		// Columns
		const string COL__ITEM_PID = "item_pid";
		const string COL__CATEGORY_ID = "category_id";
		const string COL__TRACK_NUMBER = "track_number";
		const string COL__DISC_NUMBER = "disc_number";
		const string COL__ITEM_ARTIST_PID = "item_artist_pid";
		const string COL__ITEM_ARTIST = "item_artist";
		const string COL__ALBUM_PID = "album_pid";
		const string COL__ALBUM = "album";
		const string COL__COMPOSER_PID = "composer_pid";
		const string COL__COMPOSER = "composer";
		const string COL__GENRE_ID = "genre_id";
		const string COL__GENRE = "genre";
		const string COL__LOCATION_KIND_ID = "location_kind_id";
		const string COL__KIND = "kind";
		const string COL__LYRICS = "lyrics";
		const string COL__BASE_LOCATION_ID = "base_location_id";
		const string COL__PATH = "path";
		const string COL__PLAY_COUNT_USER = "play_count_user";
		const string COL__USER_RATING = "user_rating";
		const string COL__TITLE = "title";
		const string COL__COMMENT = "comment";
		const string COL__LOCATION = "location";
		const string COL__MEDIA_KIND = "media_kind";
		const string COL__ARTWORK_CACHE_ID = "artwork_cache_id";
		const string COL__SAMPLE_RATE = "sample_rate";
		const string COL__START_TIME_MS = "start_time_ms";
		const string COL__STOP_TIME_MS = "stop_time_ms";
		const string COL__TOTAL_TIME_MS = "total_time_ms";
		const string COL__DATE_CREATED = "date_created";
		const string COL__FILE_SIZE = "file_size";
		const string COL__BIT_RATE = "bit_rate";
		const string COL__RELATIVE_VOLUME = "relative_volume";
		const string COL__BPM = "bpm";
		const string COL__TRACK_COUNT = "track_count";
		const string COL__DISC_COUNT = "disc_count";
		const string COL__YEAR = "year";
		const string COL__AUDIO_FORMAT = "audio_format";
		const string COL__IS_ITUNES_U = "is_itunes_u";
		const string COL__CACHE_ID = "cache_id";
		const string COL__LENGTH = "length";
		const string COL__FORMAT_ID = "format_id";
		const string COL__OFFSET = "offset";
		const string COL__EXTRA_LENGTH = "extra_length";
		const string COL__SUB_RECT_WIDTH = "sub_rect_width";
		const string COL__SUB_RECT_HEIGHT = "sub_rect_height";
		const string COL__SUB_RECT_ORIGIN_X = "sub_rect_origin_x";
		const string COL__SUB_RECT_ORIGIN_Y = "sub_rect_origin_y";
		const string COL__CONTAINER_PID = "container_pid";
		const string COL__IS_HIDDEN = "is_hidden";
		const string COL__SMART_IS_DYNAMIC = "smart_is_dynamic";
		const string COL__SMART_IS_GENIUS = "smart_is_genius";
		const string COL__SMART_IS_FOLDER = "smart_is_folder";
		const string COL__SMART_IS_FILTERED = "smart_is_filtered";
		const string COL__SMART_IS_LIMITED = "smart_is_limited";
		const string COL__NAME = "name";
		const string COL__ITEM_PID_DATA = "item_pid_data";
		const string COL__PRIMARY_CONTAINER_PID = "primary_container_pid";
		#endregion

		/// <summary>
		/// Only stores the manager and the file path. Nothing is read until InitMediaLibraryParser
		/// runs, so a missing file is found on the worker thread, not here.
		/// </summary>
		internal MPMediaLibraryParseriOS5(IEDeviceDatabaseManager parentDDM, string mediaLibraryPath) : base()
		{
			_parentDDM = parentDDM;
			_libPath = mediaLibraryPath;
		}
	
		internal void InitMediaLibraryParser()
		{
			// we're going to kick off another thread to handle the media library parsing
			Thread parseThread = new Thread(new ThreadStart(MediaLibraryParseThreadStart));
			// Returns as soon as the thread starts. Callers learn the outcome only through the
			// manager's MediaLibraryFinishedParsing call and its MediaLibraryDBStatus, which the
			// worker sets on each exit path.
			parseThread.Start();
		}

		// thread entry function for media library parsing
		private void MediaLibraryParseThreadStart()
		{
			// A missing file runs the same completion steps as the finally block below, with a
			// null check on the status item, and adds no tracks.
			if (!File.Exists(_libPath))
			{
				TorriVo.LogViewer.LogEvent(MPLogLevel.Error, "MEDIA LIBRARY PARSER: requested media library doesn't exist");
				_parentDDM.MediaLibraryDBStatus = IEDeviceDatabaseManager.DatabaseStatus.Loaded;

				if (_parentDDM.MediaLibraryLoadingStatusItem != null)
				{
					MPStatusManager.RemoveItem(_parentDDM.MediaLibraryLoadingStatusItem);
				}

				_parentDDM.MediaLibraryLoadingStatusItem = null;
				_parentDDM.MediaLibraryFinishedParsing();
				return;
			}

			try
			{ 
				// get all the items in the library.  this will also populate our playlists.
				try
				{
					TorriVo.LogViewer.LogEvent(MPLogLevel.Info, "MEDIA LIBRARY PARSER: getting raw library items (iOS5)");

					System.DateTime start = System.DateTime.UtcNow;
					// Exceptions here are logged and swallowed. Rows read before a failure stay in
					// _libraryDict, and the later steps still run on them.
					GetRawLibraryItems();
					System.DateTime end = System.DateTime.UtcNow;
	
					Console.WriteLine("ML: GetRawLibraryItems() took: " + (end - start).TotalMilliseconds + " ms.");
				}
				catch (Exception e)
				{
					TorriVo.LogViewer.LogEvent(MPLogLevel.Error, e.ToString());
				}
	
				// The enrichment steps run only when at least one raw item was read, and their
				// order matters. GetItemExtras must come first: it drops items without a location
				// and sets fileNameOnDevice, which GetBaseLocation later joins to the base path.
				// GetLocationKind sets fileType, which the purchase merge below copies.
				if (_libraryDict.Count > 0)
				{
					System.DateTime start;
					System.DateTime end;

					start = System.DateTime.UtcNow;
				    GetItemExtras();
					end = System.DateTime.UtcNow;
					Console.WriteLine("ML: GetItemExtras() took: " + (end - start).TotalMilliseconds + " ms.");

					start = System.DateTime.UtcNow;
				    GetItemArtist();
					end = System.DateTime.UtcNow;
					Console.WriteLine("ML: GetItemArtist() took: " + (end - start).TotalMilliseconds + " ms.");

					start = System.DateTime.UtcNow;
				    GetItemAlbum();
					end = System.DateTime.UtcNow;
					Console.WriteLine("ML: GetItemAlbum() took: " + (end - start).TotalMilliseconds + " ms.");

					start = System.DateTime.UtcNow;
				    GetItemGenre();
					end = System.DateTime.UtcNow;
					Console.WriteLine("ML: GetItemGenre() took: " + (end - start).TotalMilliseconds + " ms.");

					start = System.DateTime.UtcNow;
				    GetItemComposer();
					end = System.DateTime.UtcNow;
					Console.WriteLine("ML: GetItemComposer() took: " + (end - start).TotalMilliseconds + " ms.");

					start = System.DateTime.UtcNow;
				    GetItemLyrics();
					end = System.DateTime.UtcNow;
					Console.WriteLine("ML: GetItemLyrics() took: " + (end - start).TotalMilliseconds + " ms.");

					start = System.DateTime.UtcNow;
				    GetItemStats();
					end = System.DateTime.UtcNow;
					Console.WriteLine("ML: GetItemStats() took: " + (end - start).TotalMilliseconds + " ms.");

					start = System.DateTime.UtcNow;
				    GetBaseLocation();			
					end = System.DateTime.UtcNow;
					Console.WriteLine("ML: GetBaseLocation() took: " + (end - start).TotalMilliseconds + " ms.");

					start = System.DateTime.UtcNow;
				    GetLocationKind();					
					end = System.DateTime.UtcNow;
					Console.WriteLine("ML: GetLocationKind() took: " + (end - start).TotalMilliseconds + " ms.");
				}

				// Tracks enter the collection only after all enrichment, so items removed by
				// GetItemExtras never reach it.
				_parentDDM.MediaCollection.AllMediaTracks.AddRange(_libraryDict.Values);

				List<MPMediaTrack> ringtones;

				try
				{
					// A ringtone failure is only written to the console, so voice memos, purchases
					// and playlists are still parsed.
					ringtones = new MPRingtonesParser(_parentDDM).GetRingtones();

					// if we have ringtones, add the category playlist so they show up in the browser
					if (ringtones.Count > 0)
					{
						_parentDDM.MediaCollection.AllMediaTracks.AddRange(ringtones);
						MPMediaPlaylist playlistRingtones = new MPMediaPlaylist(_parentDDM, MPMediaPlaylistType.Ringtones);
						playlistRingtones.isCategoryPlaylistType = true;
						playlistRingtones.name = playlistRingtones.categoryPlaylistType.ToString();
						categoryPlaylists.Add(playlistRingtones);
					}
				}
				catch (Exception e)
				{
					Console.WriteLine("Unable to parse ringtones.  Error code: \n" + e.ToString());
				}

				// parse voice memos
				try
				{
					List<MPMediaTrack> voiceMemos = new MPVoiceMemoParser(_parentDDM).GetVoiceMemos();

					// if we have voice memos, add the category playlist so they show up in the browser
					if (voiceMemos.Count > 0)
					{
						_parentDDM.MediaCollection.AllMediaTracks.AddRange(voiceMemos);
						MPMediaPlaylist playlistVoiceMemos = new MPMediaPlaylist(_parentDDM, MPMediaPlaylistType.VoiceMemos);
						playlistVoiceMemos.isCategoryPlaylistType = true;
						// This literal is the same container name that GetPlaylists recategorises
						// as VoiceMemos.
						playlistVoiceMemos.name = "Voice Memos";
						categoryPlaylists.Add(playlistVoiceMemos);
					}
				}
				catch(Exception e)
				{
					Console.WriteLine("Unable to parse voice memos.  Error code: \n" + e.ToString());
				}

				// parse purchases
				List<MPMediaTrack> purchases = new MPPurchasesParser(_parentDDM).GetPurchases();
				
				// Each purchased track replaces the collection track with the same trackIDNum and
				// inherits its fileType. The break ends the inner loop right after Remove, so
				// enumeration never continues over the changed list. A purchase with no match is
				// simply added. Unlike the ringtone and voice memo steps, a failure here reaches
				// only the outer handler, which then skips playlists and artwork.
				foreach (MPMediaTrack mediaTrack in purchases)
				{
					foreach (MPMediaTrack originalTrack in _parentDDM.MediaCollection.AllMediaTracks)
					{
						if (mediaTrack.trackIDNum == originalTrack.trackIDNum)
						{
							mediaTrack.fileType = originalTrack.fileType;
							_parentDDM.MediaCollection.AllMediaTracks.Remove(originalTrack);
							break;
						}
					}
				}
			
				_parentDDM.MediaCollection.AllMediaTracks.AddRange(purchases);

				_parentDDM.MediaCollection.AllMediaPlaylists = new List<MPMediaPlaylist>();
				// The categoryPlaylists list itself becomes the collection's list, replacing the
				// one created on the line before. The user playlists are therefore appended to
				// categoryPlaylists, and both names refer to one list.
				_parentDDM.MediaCollection.AllMediaPlaylists = categoryPlaylists;
				_parentDDM.MediaCollection.AllMediaPlaylists.AddRange(GetPlaylists());

				_parentDDM.MediaCollection.SortMediaPlaylists();

				try
				{
					// GetMediaInfoDict returns null on its own failure, so AllMediaArtwork can be
					// null after this line.
					_parentDDM.MediaCollection.AllMediaArtwork = GetMediaInfoDict();
				}
				catch(Exception e)
				{
					TorriVo.LogViewer.LogEvent("Unable to parse iOS5 MediaCollection.AllMediaArtwork: " + e.ToString());
				}
			}
			catch (Exception e)
			{
				TorriVo.LogViewer.LogEvent("Unable to parse iOS5 MediaCollection: " + e.ToString());
			}
			finally
			{
				// Runs after success or failure alike. It marks the database loaded, removes the
				// loading status item and notifies the manager, so nothing waits on a parse that
				// threw.
				_parentDDM.MediaLibraryDBStatus = IEDeviceDatabaseManager.DatabaseStatus.Loaded;
				MPStatusManager.RemoveItem(_parentDDM.MediaLibraryLoadingStatusItem);
				_parentDDM.MediaLibraryLoadingStatusItem = null;
				_parentDDM.MediaLibraryFinishedParsing();
			}
		}

		#region SQL helper methods
		/// <summary>
		/// Reads a column by name and gives null when the reader has no such column. A DBNull from
		/// the database is returned as is, unlike with the ordinal helpers below.
		/// </summary>
		private object SafeSQLRead(SQLiteDataReader sqlReader, string colStr)
		{
			object val = null;
			try
			{
				val = sqlReader[colStr];
			}
			catch (IndexOutOfRangeException)
			{
				// if there is no value, then there will be null
			}
			return val;
		}

		/// <summary>
		/// Resolves a column name once before a read loop. The value -1 marks a column absent from
		/// this database, and each SafeSQLOrd* helper treats it as an empty value.
		/// </summary>
		private int SafeSQLGetOrdinal(SQLiteDataReader sqlReader, string colName)
		{
			int val = -1;
			try
			{
				val = sqlReader.GetOrdinal(colName);
			}
			catch (Exception)
			{
				// if there is no such column, the ordinal stays -1
			}
			return val;
		}

		/// <summary>
		/// Maps both a missing column (ordinal below 0) and SQL NULL to a C# null, so callers test
		/// only for null. When the result is passed to Convert.ToInt32 and similar methods, a null
		/// becomes 0.
		/// </summary>
		private object SafeSQLOrdRead(SQLiteDataReader sqlReader, int ordinal)
		{
			if (ordinal < 0)
				return null;

			object val = sqlReader[ordinal];
			if (val == DBNull.Value)
				return null;
			return val;
		}

		/// <summary>
		/// Returns 0 for a missing column, for NULL, or for a value Convert.ToInt32 rejects. For
		/// example, a non-numeric text value gives 0 instead of an exception.
		/// </summary>
		private int SafeSQLOrdReadInt(SQLiteDataReader sqlReader, int ordinal)
		{
			if (ordinal < 0)
				return 0;

			object val = sqlReader[ordinal];
			if (val == DBNull.Value)
				return 0;

			int ret = 0;
			try
			{
				ret = Convert.ToInt32(val);
			}
			catch
			{
			}
			return ret;
		}

		/// <summary>
		/// Same rules as SafeSQLOrdReadInt but with a 64-bit result, so large PIDs and cache ids
		/// are not narrowed.
		/// </summary>
		private long SafeSQLOrdReadLong(SQLiteDataReader sqlReader, int ordinal)
		{
			if (ordinal < 0)
				return 0;

			object val = sqlReader[ordinal];
			if (val == DBNull.Value)
				return 0;

			long ret = 0;
			try
			{
				ret = Convert.ToInt64(val);
			}
			catch
			{
			}
			return ret;
		}
		#endregion

		/// <summary>
		/// Builds _libraryDict from the item table, and every later step looks tracks up in it.
		/// Each row becomes one MPMediaTrack keyed by item_pid, holding the foreign keys that the
		/// lookup steps resolve into names and paths. A later row with the same PID overwrites an
		/// earlier one. If the table is absent nothing is added, and the caller then skips all
		/// enrichment.
		/// </summary>
		private void GetRawLibraryItems()
		{
			// get each item in the library
			SQLiteConnection mediaLibraryConn = null;
			SQLiteDataReader reader = null;
			if (ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ITEM))
				reader = ParserUtilities.LoadSQLiteReader(_libPath, TABLE__ITEM, ref mediaLibraryConn);

			if (reader != null)
			{
				// Ordinals are resolved once so the loop reads by index. A column missing from
				// this schema gives -1, and the field gets whatever PolishRawSQLLong returns for
				// null.
				int ordPID = SafeSQLGetOrdinal(reader, COL__ITEM_PID);
				int ordArtPID = SafeSQLGetOrdinal(reader, COL__ITEM_ARTIST_PID);
				int ordAlbPID = SafeSQLGetOrdinal(reader, COL__ALBUM_PID);
				int ordComPID = SafeSQLGetOrdinal(reader, COL__COMPOSER_PID);
				int ordBaseId = SafeSQLGetOrdinal(reader, COL__BASE_LOCATION_ID);
				int ordKindId = SafeSQLGetOrdinal(reader, COL__LOCATION_KIND_ID);
				int ordCatId = SafeSQLGetOrdinal(reader, COL__CATEGORY_ID);
				int ordTrackNum = SafeSQLGetOrdinal(reader, COL__TRACK_NUMBER);
				int ordDiscNum = SafeSQLGetOrdinal(reader, COL__DISC_NUMBER);
				int ordGenreID = SafeSQLGetOrdinal(reader, COL__GENRE_ID);

				while (reader.Read() == true)
				{
					MPMediaTrack item = new MPMediaTrack(_parentDDM, MPDatabaseType.MediaLibrarySqlite);

					long trackID = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordPID));
					item.trackIDNum = trackID;

					item.item_artist_pid = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordArtPID));
					item.album_pid = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordAlbPID));
					item.composer_pid = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordComPID));

					item.base_location_id = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordBaseId));
					item.location_kind_id = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordKindId));

					item.category_id = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordCatId));
					// Track and disc numbers are narrowed to int. A stored value outside the int
					// range makes Convert.ToInt32 throw, which ends this pass and leaves only the
					// rows read so far.
					item.trackNumberInAlbum = Convert.ToInt32(ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordTrackNum)));
					item.discNumber = Convert.ToInt32(ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordDiscNum)));
					item.genre_id = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordGenreID));

					_libraryDict[item.trackIDNum] = item;
				}
			}

			if (mediaLibraryConn != null)
				mediaLibraryConn.Close();
		}

		// a bunch of getters
		private void SetFieldsFromDictionaryValues(Dictionary<long, string> itemDict, string varName)
		{
			// Copies resolved names into every track by its foreign key, choosing the target field
			// by varName: "artist", "album", "composer", "genre" or "locationKind". Any other name
			// changes nothing. TryGetValue always assigns its out argument, so a missing key
			// writes null. For example, album_pid 42 with no row 42 in the album table leaves
			// album null.
			foreach (KeyValuePair<long, MPMediaTrack> pairs in _libraryDict)
			{
				MPMediaTrack item = (MPMediaTrack) pairs.Value;

				if (varName.Equals("artist"))
				{
					if (itemDict.TryGetValue(item.item_artist_pid, out item.artist) == true)
						continue;
				}
				else if (varName.Equals("album"))
				{
					if (itemDict.TryGetValue(item.album_pid, out item.album) == true)
						continue;
				}
				else if (varName.Equals("composer"))
				{
					if (itemDict.TryGetValue(item.composer_pid, out item.composer) == true)
						continue;
				}
				else if (varName.Equals("genre"))
				{
					if (itemDict.TryGetValue(item.genre_id, out item.genre) == true)
						continue;
				}
				else if (varName.Equals("locationKind"))
				{
					itemDict.TryGetValue(item.location_kind_id, out item.fileType);
				}
			}
		}

		/// <summary>
		/// Loads item_artist into a map from PID to name and closes the connection before any track
		/// is touched. It then fills each track's artist through SetFieldsFromDictionaryValues.
		/// Returns false without changing any track when the table is absent.
		/// </summary>
		private bool GetItemArtist()
		{
			Dictionary<long, string> artistDict = new Dictionary<long, string>();
			SQLiteConnection mediaLibraryConn = null;
			SQLiteCommand sqlComm = null;
			SQLiteDataReader reader = null;

			if (!ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ITEM_ARTIST))
				return false;

			reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ITEM_ARTIST, ref mediaLibraryConn, ref sqlComm);
			ParserUtilities.GetValidTextualField(ref artistDict, COL__ITEM_ARTIST_PID, COL__ITEM_ARTIST, reader);

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
			SetFieldsFromDictionaryValues(artistDict, "artist");

			return true;
		}

		/// <summary>
		/// Same pattern as GetItemArtist for the album table. The varName passed is COL__ALBUM,
		/// whose value matches the "album" branch of SetFieldsFromDictionaryValues.
		/// </summary>
		private bool GetItemAlbum()
		{
			Dictionary<long, string> albumDict = new Dictionary<long, string>();
			SQLiteConnection mediaLibraryConn = null;
			SQLiteCommand sqlComm = null;
			SQLiteDataReader reader = null;

			if (!ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ALBUM))
				return false;

			reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ALBUM, ref mediaLibraryConn, ref sqlComm);
			ParserUtilities.GetValidTextualField(ref albumDict, COL__ALBUM_PID, COL__ALBUM, reader);

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
			SetFieldsFromDictionaryValues(albumDict, COL__ALBUM);

			return true;
		}

		/// <summary>
		/// Same pattern for composers, matched through composer_pid.
		/// </summary>
		private bool GetItemComposer()
		{
			Dictionary<long, string> composerDict = new Dictionary<long, string>();
			SQLiteConnection mediaLibraryConn = null;
			SQLiteCommand sqlComm = null;
			SQLiteDataReader reader = null;

			if (!ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__COMPOSER))
				return false;

			reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__COMPOSER, ref mediaLibraryConn, ref sqlComm);
			ParserUtilities.GetValidTextualField(ref composerDict, COL__COMPOSER_PID, COL__COMPOSER, reader);

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
			SetFieldsFromDictionaryValues(composerDict, COL__COMPOSER);

			return true;
		}
		
		/// <summary>
		/// Same pattern for genres, matched through genre_id rather than a PID column.
		/// </summary>
		private bool GetItemGenre()
		{
			Dictionary<long, string> genreDict = new Dictionary<long, string>();
			SQLiteConnection mediaLibraryConn = null;
			SQLiteCommand sqlComm = null;
			SQLiteDataReader reader = null;

			if (!ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__GENRE))
				return false;

			reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__GENRE, ref mediaLibraryConn, ref sqlComm);
			ParserUtilities.GetValidTextualField(ref genreDict, COL__GENRE_ID, COL__GENRE, reader);

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
			SetFieldsFromDictionaryValues(genreDict, COL__GENRE);

			return true;
		}

		/// <summary>
		/// Resolves location_kind_id to a kind string stored in fileType. This runs last in the
		/// parse sequence, and the purchase merge then copies the result into matching purchased
		/// tracks.
		/// </summary>
		private bool GetLocationKind()
		{
			Dictionary<long, string> kindDict = new Dictionary<long, string>();
			SQLiteConnection mediaLibraryConn = null;
			SQLiteCommand sqlComm = null;
			SQLiteDataReader reader = null;

			if (!ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__LOCATION_KIND))
				return false;

			reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__LOCATION_KIND, ref mediaLibraryConn, ref sqlComm);
			ParserUtilities.GetValidTextualField(ref kindDict, COL__LOCATION_KIND_ID, COL__KIND, reader);

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
			SetFieldsFromDictionaryValues(kindDict, "locationKind");

			return true;
		}

		/// <summary>
		/// Fills lyrics only for rows whose item_pid is a known track. Rows for other tracks,
		/// including those GetItemExtras removed, are ignored. Returns true whether or not the
		/// table exists.
		/// </summary>
		private bool GetItemLyrics()
		{
			SQLiteConnection mediaLibraryConn = null;
			SQLiteCommand sqlComm = null;
			SQLiteDataReader reader = null;

			if (ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__LYRICS))
				reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__LYRICS, ref mediaLibraryConn, ref sqlComm);
					
			if (reader != null)
			{
				int ordPID = SafeSQLGetOrdinal(reader, COL__ITEM_PID);
				int ordLyrics = SafeSQLGetOrdinal(reader, COL__LYRICS);

				while (reader.Read() == true)
				{
					long pid = (long) SafeSQLOrdRead(reader, ordPID);
					string lyrics = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(reader, ordLyrics));

					if (_libraryDict.ContainsKey(pid))
					{
						_libraryDict[pid].lyrics = lyrics;
					}
				}
			}

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
			return true;
		}

		/// <summary>
		/// Builds each track's path as the base path, a "/" and fileNameOnDevice. For example, base
		/// "A/B" and file "c.mp3" give "A/B/c.mp3". Tracks with base_location_id 0, an unknown id
		/// or no file name keep their earlier fileSource, which is why this must run after
		/// GetItemExtras.
		/// </summary>
		private bool GetBaseLocation()
		{
			Dictionary<long, string> baseLocationDict = new Dictionary<long, string>();
			SQLiteConnection mediaLibraryConn = null;
			SQLiteCommand sqlComm = null;
			SQLiteDataReader reader = null;

			if (!ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__BASE_LOCATION))
				return false;

			reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__BASE_LOCATION, ref mediaLibraryConn, ref sqlComm);
			ParserUtilities.GetValidTextualField(ref baseLocationDict, COL__BASE_LOCATION_ID, COL__PATH, reader);

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);

			foreach (KeyValuePair<long, MPMediaTrack> pairs in _libraryDict)
			{
				MPMediaTrack item = (MPMediaTrack) pairs.Value;

				if (item.base_location_id != 0 && 
				    baseLocationDict.ContainsKey(item.base_location_id) &&
				    item.fileNameOnDevice != null)
				{
					item.fileSource = baseLocationDict[item.base_location_id] + "/" + item.fileNameOnDevice;
				}
			}

			return true;
		}

		/// <summary>
		/// Sets play count and rating from item_stats for known tracks. Any exception ends the
		/// whole pass and returns false, so tracks after the failing row get no stats.
		/// </summary>
		private bool GetItemStats()
		{
			try
			{
				SQLiteConnection mediaLibraryConn = null;
				SQLiteCommand sqlComm = null;
				SQLiteDataReader reader = null;

				if (ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ITEM_STATS))
					reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ITEM_STATS, ref mediaLibraryConn, ref sqlComm);

				if (reader != null)
				{
					int ordPID = SafeSQLGetOrdinal(reader, COL__ITEM_PID);
					int ordPlayCount = SafeSQLGetOrdinal(reader, COL__PLAY_COUNT_USER);
					int ordRating = SafeSQLGetOrdinal(reader, COL__USER_RATING);

					while (reader.Read() == true)
					{
						long pid = (long) SafeSQLOrdRead(reader, ordPID);

						if (_libraryDict.ContainsKey(pid))
						{
							MPMediaTrack item = _libraryDict[pid];

							item.playCount = ParserUtilities.PolishRawSQLUInt(SafeSQLOrdRead(reader, ordPlayCount));
							// The stored rating is divided by 20: a user_rating of 100 gives 5,
							// and 60 gives 3.
							item.rating = ParserUtilities.PolishRawSQLUInt(SafeSQLOrdRead(reader, ordRating)) / 20;
						}
					}
				}

				ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
				return true;
			}
			catch (Exception)
			{ 
				return false;
			}
		}
		/// <summary>
		/// Reads per-track metadata from item_extra and also filters the library: a track whose
		/// location is null or empty is removed from _libraryDict, so no later step and no
		/// collection sees it. For each kept track, the type is resolved before AddCategoryPlaylist
		/// is called, and the sizes and counts are read after it.
		/// </summary>
		private bool GetItemExtras()
		{
			SQLiteConnection mediaLibraryConn = null;
			SQLiteCommand sqlComm = null;
			SQLiteDataReader reader = null;

			if (ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ITEM_EXTRA))
				reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ITEM_EXTRA, ref mediaLibraryConn, ref sqlComm);

			if (reader != null)
			{
				int ordPID = SafeSQLGetOrdinal(reader, COL__ITEM_PID);
				int ordTitle = SafeSQLGetOrdinal(reader, COL__TITLE);
				int ordComment = SafeSQLGetOrdinal(reader, COL__COMMENT);
				int ordMediaType = SafeSQLGetOrdinal(reader, COL__MEDIA_KIND);
				int ordArtCacheID = SafeSQLGetOrdinal(reader, COL__ARTWORK_CACHE_ID);
				int ordSampleRate = SafeSQLGetOrdinal(reader, COL__SAMPLE_RATE);
				int ordTotalMs = SafeSQLGetOrdinal(reader, COL__TOTAL_TIME_MS);
				int ordStartMs = SafeSQLGetOrdinal(reader, COL__START_TIME_MS);
				int ordStopMs = SafeSQLGetOrdinal(reader, COL__STOP_TIME_MS);
				int ordCreatedDate = SafeSQLGetOrdinal(reader, COL__DATE_CREATED);
				int ordIsItunesU = SafeSQLGetOrdinal(reader, COL__IS_ITUNES_U);
				int ordFilesize = SafeSQLGetOrdinal(reader, COL__FILE_SIZE);
				int ordBitrate = SafeSQLGetOrdinal(reader, COL__BIT_RATE);
				int ordRelativeVol = SafeSQLGetOrdinal(reader, COL__RELATIVE_VOLUME);
				int ordBPM = SafeSQLGetOrdinal(reader, COL__BPM);
				int ordTrackCount = SafeSQLGetOrdinal(reader, COL__TRACK_COUNT);
				int ordDiscCount = SafeSQLGetOrdinal(reader, COL__DISC_COUNT);
				int ordYear = SafeSQLGetOrdinal(reader, COL__YEAR);
				int ordAudioFmt = SafeSQLGetOrdinal(reader, COL__AUDIO_FORMAT);
				int ordLocation = SafeSQLGetOrdinal(reader, COL__LOCATION);
				
				while (reader.Read() == true)
				{
					long pid = (long) SafeSQLOrdRead(reader, ordPID);

					if (_libraryDict.ContainsKey(pid))
					{
						MPMediaTrack item = _libraryDict[pid];

						// Each row is guarded on its own. A conversion error is logged as a
						// warning, and the track keeps the fields assigned before the failing
						// line, so the order of these assignments decides what survives a bad
						// value.
						try
						{
							item.name = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(reader, ordTitle));
							item.comment = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(reader, ordComment));
							item.fileNameOnDevice = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(reader, ordLocation));

							if (string.IsNullOrEmpty(item.fileNameOnDevice))   // like Voice Memos...
							{
								// Removing here does not disturb iteration because the loop walks
								// the SQL reader, not the dictionary.
								_libraryDict.Remove(pid);
								continue;
							}

							item.mediaType = SafeSQLOrdReadInt(reader, ordMediaType);
							item.artwork_cache_id = SafeSQLOrdReadLong(reader, ordArtCacheID);
							// Convert on a null, from a missing column or SQL NULL, returns 0, so
							// absent timings become 0 rather than failing.
							item.sampleRate = Convert.ToInt32(SafeSQLOrdRead(reader, ordSampleRate));
							item.timeInMillis = Convert.ToInt64(SafeSQLOrdRead(reader, ordTotalMs));
							item.startTimeInMillis = Convert.ToInt64(SafeSQLOrdRead(reader, ordStartMs));
							item.stopTimeInMillis = Convert.ToInt64(SafeSQLOrdRead(reader, ordStopMs));

							long rawDate = (long) SafeSQLOrdRead(reader, ordCreatedDate);
							// Only positive timestamps are converted, so 0 leaves dateAdded unset.
							// A PolishSQLDate failure is logged without abandoning the row.
							if (rawDate > 0 )
							{
								try
								{
									item.dateAdded = ParserUtilities.PolishSQLDate(rawDate.ToString());
								}
								catch (Exception e)
								{
									TorriVo.LogViewer.LogEvent(MPLogLevel.Error, e.ToString());
								}
							}

							// since not all media files have a specified media type (in iOS 4.1, for example), 
							// we need to check everything else...
							switch (item.mediaType)
							{
								case IOS5_MEDIA_TYPE__SONG: item.TrackType = MPMediaTrackType.Music; break;
								case IOS5_MEDIA_TYPE__MOVIE: item.TrackType = MPMediaTrackType.Movie; break;
								case IOS5_MEDIA_TYPE__PODCAST: item.TrackType = MPMediaTrackType.Podcast; break;
								case IOS5_MEDIA_TYPE__VIDEO_PODCAST: item.TrackType = MPMediaTrackType.VideoPodcast; break;
								case IOS5_MEDIA_TYPE__AUDIO_BOOK: item.TrackType = MPMediaTrackType.AudioBook; break;
								case IOS5_MEDIA_TYPE__MUSIC_VIDEO: item.TrackType = MPMediaTrackType.MusicVideo; break;
								case IOS5_MEDIA_TYPE__TV_SHOW: item.TrackType = MPMediaTrackType.TvShow; break;
								default:
									{
										// Unlisted codes land here, including 0 when media_kind is
										// NULL or missing. The track is typed iTunesU only when
										// is_itunes_u is present and parses true; otherwise
										// TrackType keeps its earlier value. For example,
										// media_kind 33 gives MusicVideo directly, while 0 with
										// is_itunes_u true gives iTunesU.
										object isITunesU = SafeSQLOrdRead(reader, ordIsItunesU);
										if (isITunesU != null && ParserUtilities.PolishSQLBool(isITunesU.ToString()) == true)
										{
											item.TrackType = MPMediaTrackType.iTunesU;
										}
									}
									break;
							}

							AddCategoryPlaylist(item);

							// A negative size makes Convert.ToUInt64 throw. The row's catch then
							// logs it, and bit rate, volume, BPM, counts, year and format stay
							// unset for that track.
							item.byteSize = Convert.ToUInt64(SafeSQLOrdRead(reader, ordFilesize));
							item.bitRate = Convert.ToInt32(SafeSQLOrdRead(reader, ordBitrate));
							item.relativeVolume = Convert.ToInt64(SafeSQLOrdRead(reader, ordRelativeVol));
							item.BPM = Convert.ToInt64(SafeSQLOrdRead(reader, ordBPM));
							item.totalTracksInAlbum = Convert.ToInt32(SafeSQLOrdRead(reader, ordTrackCount));
							item.discCount = Convert.ToInt32(SafeSQLOrdRead(reader, ordDiscCount));
							item.year = Convert.ToUInt32(SafeSQLOrdRead(reader, ordYear));
							item.audioFormat = Convert.ToInt32(SafeSQLOrdRead(reader, ordAudioFmt));
						}
						catch (Exception e)
						{
							TorriVo.LogViewer.LogEvent(MPLogLevel.Warning, "Error with extras: " + e.ToString());
						}
					}
				}
			}

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
			return true;
		}

		/// <summary>
		/// Builds the artwork map keyed by cache_id, which tracks reference through
		/// artwork_cache_id. Any exception returns null instead of a partial map.
		/// </summary>
		private Dictionary<long, MPMediaArtworkInfo> GetMediaInfoDict()
		{
			try
			{
				Dictionary<long, MPMediaArtworkInfo> mediaInfoDict = new Dictionary<long, MPMediaArtworkInfo>();

				SQLiteConnection mediaLibraryConn = null;
				SQLiteCommand sqlComm = null;
				SQLiteDataReader reader = null;

				if (ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ARTWORK_INFO))
					reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ARTWORK_INFO, ref mediaLibraryConn, ref sqlComm);

				if (reader != null)
				{
					int ordCachedID = SafeSQLGetOrdinal(reader, COL__CACHE_ID);
					int ordLength = SafeSQLGetOrdinal(reader, COL__LENGTH);
					int ordFormatID = SafeSQLGetOrdinal(reader, COL__FORMAT_ID);
					int ordOffset = SafeSQLGetOrdinal(reader, COL__OFFSET);
					int ordExtraLength = SafeSQLGetOrdinal(reader, COL__EXTRA_LENGTH);
					int ordSubRectWidth = SafeSQLGetOrdinal(reader, COL__SUB_RECT_WIDTH);
					int ordSubRectHeight = SafeSQLGetOrdinal(reader, COL__SUB_RECT_HEIGHT);
					int ordSubRectOriginX = SafeSQLGetOrdinal(reader, COL__SUB_RECT_ORIGIN_X);
					int ordSubRectOriginY = SafeSQLGetOrdinal(reader, COL__SUB_RECT_ORIGIN_Y);

					while (reader.Read() == true)
					{
						long cachedID = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordCachedID));
						long length = Convert.ToInt64(ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(reader, ordLength)));

						// if we already have this information stored and it's shorter than the info we're looking at now...
						if (mediaInfoDict.ContainsKey(cachedID))
						{ 
							// When rows share a cache_id, only the longest is kept. For example,
							// lengths 1000 then 4000 for id 7 leave the 4000 row, while an equal
							// length keeps the first row.
							if (mediaInfoDict[cachedID].length >= (ulong)length)
							{
								continue;   // skip this info and move along...
							}
							else
							{
								mediaInfoDict.Remove(cachedID);
							}
						}

						MPMediaArtworkInfo mediaInfo = new MPMediaArtworkInfo(); 
						mediaInfo.cache_id = cachedID;
						mediaInfo.length = (ulong) length;
						mediaInfo.format_id = ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(reader, ordFormatID));
						mediaInfo.offset = Convert.ToUInt64(ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(reader, ordOffset)));
						mediaInfo.extra_length = Convert.ToUInt32(ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(reader, ordExtraLength)));

						// the last 4 are unknown
						if (reader.FieldCount > 5)
						{
							mediaInfo.sub_rect_width = Convert.ToUInt32(ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(reader, ordSubRectWidth)));
							mediaInfo.sub_rect_height = Convert.ToUInt32(ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(reader, ordSubRectHeight)));
							mediaInfo.sub_rect_origin_x = Convert.ToUInt32(ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(reader, ordSubRectOriginX)));
							mediaInfo.sub_rect_origin_y = Convert.ToUInt32(ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(reader, ordSubRectOriginY)));
						}

						// Indexer assignment, so an entry removed above for being shorter is
						// re-added under the same key.
						mediaInfoDict[cachedID] = mediaInfo;
					}

					ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
				}

				return mediaInfoDict;
			}
			catch (Exception e)
			{
				TorriVo.LogViewer.LogEvent(MPLogLevel.Error, "Caught exceptin trying to get media info dict: " + e.ToString());

				return null;
			}
		}

		/// <summary>
		/// Decodes a container_items blob as a run of 8-byte integers, which BinaryReader reads in
		/// little-endian order. A 24-byte blob yields three track PIDs. If the length is not a
		/// multiple of 8, the last ReadInt64 throws, the error is logged and the PIDs read so far
		/// are returned. A null or non-byte-array input is logged the same way and yields an empty
		/// list.
		/// </summary>
		private List<long> ParseContainerItemPIDData(object data)
		{
			List<long> ret = new List<long>();
			try
			{
				var memoryStream = new MemoryStream((Byte[])data);
				var reader = new BinaryReader(memoryStream);

				while (reader.BaseStream.Position < reader.BaseStream.Length)
				{
					long pid = reader.ReadInt64();
					ret.Add(pid);
				}

				reader.Close();
				memoryStream.Close();
			}
			catch (Exception e)
			{
				TorriVo.LogViewer.LogEvent(MPLogLevel.Error, e.ToString());
			}

			return ret;
		}

		/// <summary>
		/// Builds user playlists in three passes over separate tables, closing each connection
		/// before the next opens. The container table gives and filters the playlists,
		/// container_items attaches track PIDs, and db_info names the primary container, which is
		/// flagged as master and left out. Only visible playlists that are not Podcasts, Smart or
		/// Genius are returned, including those recategorised as Voice Memos or Purchased.
		/// </summary>
		private List<MPMediaPlaylist> GetPlaylists()
		{
			// playlists
			Dictionary<long, MPMediaPlaylist> playlistDict = new Dictionary<long, MPMediaPlaylist>();

			SQLiteConnection mediaLibraryConn = null;
			SQLiteCommand sqlComm = null;
			SQLiteDataReader reader = null;

			if (ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__CONTAINER))
				reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__CONTAINER, ref mediaLibraryConn, ref sqlComm);

			if (reader != null)
			{
				int ordHidden = SafeSQLGetOrdinal(reader, COL__IS_HIDDEN);
				int ordPID = SafeSQLGetOrdinal(reader, COL__CONTAINER_PID);
				int ordDynamic = SafeSQLGetOrdinal(reader, COL__SMART_IS_DYNAMIC);
				int ordGenius = SafeSQLGetOrdinal(reader, COL__SMART_IS_GENIUS);
				int ordFolder = SafeSQLGetOrdinal(reader, COL__SMART_IS_FOLDER);
				int ordFiltered = SafeSQLGetOrdinal(reader, COL__SMART_IS_FILTERED);
				int ordLimited = SafeSQLGetOrdinal(reader, COL__SMART_IS_LIMITED);
				int ordName = SafeSQLGetOrdinal(reader, COL__NAME);

				while (reader.Read() == true)
				{
					MPMediaPlaylist playlist = new MPMediaPlaylist(_parentDDM, MPMediaPlaylistType.User);

					// Convert.ToInt64 of null gives 0, so a row with no container_pid is keyed 0.
					playlist.containerPID = Convert.ToInt64(SafeSQLOrdRead(reader, ordPID));

					// just in case is_hidden is null
					try
					{
						// If is_hidden or any smart flag is NULL, calling ToString on null throws.
						// The empty catch then ends this block, and the playlist keeps its
						// remaining defaults and is still processed. By contrast, a row whose
						// is_hidden parses true is skipped entirely.
						playlist.isHidden = ParserUtilities.PolishSQLBool(SafeSQLOrdRead(reader, ordHidden).ToString());
						if (playlist.isHidden == true)
							continue;

						bool isDynamic = ParserUtilities.PolishSQLBool(SafeSQLOrdRead(reader, ordDynamic).ToString());
						bool isGenius = ParserUtilities.PolishSQLBool(SafeSQLOrdRead(reader, ordGenius).ToString());
						bool isFolder = ParserUtilities.PolishSQLBool(SafeSQLOrdRead(reader, ordFolder).ToString());
						bool isFiltered = ParserUtilities.PolishSQLBool(SafeSQLOrdRead(reader, ordFiltered).ToString());
						bool isLimited = ParserUtilities.PolishSQLBool(SafeSQLOrdRead(reader, ordLimited).ToString());

						// Genius is tested after dynamic, so a row with both flags ends up as
						// Genius; either way, the filter below drops it.
						playlist.isSmartPlaylist = isDynamic || isGenius || isFolder || isFiltered || isLimited;

						if (isDynamic == true)
						   playlist.categoryPlaylistType = MPMediaPlaylistType.Smart;
						if (isGenius == true)
						   playlist.categoryPlaylistType = MPMediaPlaylistType.Genius;
					}
					catch (Exception)
					{}

					playlist.name = ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(reader, ordName));

					// did this so "Voice Memos" items don't show up in Playlist in the iBrowser
					if (playlist.name == "Voice Memos")
						playlist.categoryPlaylistType = MPMediaPlaylistType.VoiceMemos;
					else if (playlist.name == "Purchased")
						playlist.categoryPlaylistType = MPMediaPlaylistType.Purchased;
					
					// Playlists named Podcasts and all Smart or Genius ones are dropped. A later
					// row with the same containerPID replaces an earlier one in the map.
					if (playlist.name == "Podcasts" || playlist.categoryPlaylistType == MPMediaPlaylistType.Genius || playlist.categoryPlaylistType == MPMediaPlaylistType.Smart)
					{
						// iExplorer doesn't support these, so they can't be manually sync'd in iExplorer, so ignore them...
					}
					else
						playlistDict[playlist.containerPID] = playlist;
				}
			}

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
			reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__CONTAINER_ITEMS, ref mediaLibraryConn, ref sqlComm);

			if (reader != null)
			{
				int ordPID = SafeSQLGetOrdinal(reader, COL__CONTAINER_PID);
				int ordPIDData = SafeSQLGetOrdinal(reader, COL__ITEM_PID_DATA);
				
				while (reader.Read() == true)
				{
					// The value stays dynamic, so ContainsKey binds at run time against the
					// dictionary's long key. Only rows matching a kept playlist are used, and a
					// second row for the same playlist overwrites the first one's track list and
					// count.
					dynamic pid = SafeSQLOrdRead(reader, ordPID);
					object pidData = SafeSQLOrdRead(reader, ordPIDData);

					// make sure we have a playlist by this PID...
					if (playlistDict.ContainsKey(pid))
					{
						MPMediaPlaylist playlist = playlistDict[pid];
						playlist.trackIDs = ParseContainerItemPIDData(pidData).ToArray();
						playlist.numberOfTracks = playlist.trackIDs.Length;
					}
				}
			}

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);

			// finally, find the playlist that holds every track, mark it as the master list and leave it out...
			reader = ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__DB_INFO, ref mediaLibraryConn, ref sqlComm);
			if (reader != null)
			{
				int ordMasterContainerPID = SafeSQLGetOrdinal(reader, COL__PRIMARY_CONTAINER_PID);
				
				while (reader.Read() == true)
				{
					// Scans until the first non-NULL primary_container_pid that names a kept
					// playlist. That playlist is marked master and removed so the full-library
					// list does not appear as a user playlist, and the loop stops.
					dynamic pid = SafeSQLOrdRead(reader, ordMasterContainerPID);

					if (!object.ReferenceEquals(pid, DBNull.Value) && playlistDict.ContainsKey(pid))
					{
						MPMediaPlaylist playlist = playlistDict[pid];
						playlist.isMasterList = true;
						playlistDict.Remove(pid);
						break;
					}
				}
			}

			ParserUtilities.SQLDisposeClose(mediaLibraryConn, sqlComm);
			// Returns a new list in dictionary order; the caller sorts the collection's playlists
			// afterwards.
			return new List<MPMediaPlaylist>(playlistDict.Values);
		}
	}
}
