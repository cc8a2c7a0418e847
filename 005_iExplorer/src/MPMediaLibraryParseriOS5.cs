/*
 * Reads an on-device media library SQLite database and fills the parent device manager's media
 * collection with tracks, playlists and artwork info. ParseMediaLibrary drives everything. It
 * first builds _libraryDict from the item table, keyed by item pid. A series of Get* passes then
 * each open one table, build an id-to-text map or read rows by pid, and write into the tracks
 * already in that dictionary. After the library tracks are added it appends ringtones and voice
 * memos, swaps purchased tracks in for library tracks with the same id, and then loads playlists
 * and the artwork map. The Safe* helpers turn a column the current schema lacks into null or zero,
 * and the passes depend on order because later ones read fields that earlier ones set.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SQLite;
using System.IO;
using System.Windows;
using Tag = TagLib.Tag;

namespace iExplorer
{
    /// <summary>
    /// Parses iTunes library (including voice memos) database
    /// </summary>
    public sealed class MPMediaLibraryParseriOS5 : MPMediaLibraryParserBase
    {

        #region Constants


            // MPMediaItemPropertyMediaType Values
            const int IOS5_MEDIA_TYPE__SONG = 0x01;
            const int IOS5_MEDIA_TYPE__MOVIE = 0x02;
            const int IOS5_MEDIA_TYPE__PODCAST = 0x04;
            /// <summary>
            /// GetMediaTrackType matches these values exactly: a media_kind of 0x06 maps to video
            /// podcast, while an unlisted combination such as 0x03 falls through to Unknown rather
            /// than being split into flags.
            /// </summary>
            const int IOS5_MEDIA_TYPE__VIDEO_PODCAST = 0x06;
            const int IOS5_MEDIA_TYPE__AUDIO_BOOK = 0x08;
            const int IOS5_MEDIA_TYPE__MUSIC_VIDEO = 0x21;
            const int IOS5_MEDIA_TYPE__TV_SHOW = 0x40;

            //MuMediaLibrary + syncdb consts
            const string TABLE__ITEM = "item";
            /// <summary>
            /// These lookup tables are joined to item rows in memory rather than in SQL; the
            /// artist, album, composer, genre, location kind and base location tables each become
            /// an id-to-text map.
            /// </summary>
            const string TABLE__ITEM_ARTIST = "item_artist";
            const string TABLE__ALBUM = "album";
            const string TABLE__COMPOSER = "composer";
            const string TABLE__GENRE = "genre";
            const string TABLE__LOCATION_KIND = "location_kind";
            const string TABLE__LYRICS = "lyrics";
            const string TABLE__BASE_LOCATION = "base_location";

            /// <summary>
            /// Column names are turned into ordinals once per reader through SafeSQLGetOrdinal; a
            /// name absent from the current schema yields -1, and the field then falls back to null
            /// or zero.
            /// </summary>
            const string COL__ITEM_PID = "item_pid";
            const string COL__CATEGORY_ID = "category_id";
            const string COL__TRACK_NUMBER = "track_number";
            const string COL__DISC_NUMBER = "disc_number";

            const string COL__ITEM_ARTIST_PID = "item_artist_pid";
            /// <summary>
            /// This is the same string as TABLE__ITEM_ARTIST; GetItemArtist passes the table
            /// constant where the text column name is expected, which works because the two strings
            /// match.
            /// </summary>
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


            //MediaLibrary consts
            const string TABLE__ITEM_STATS = "item_stats";
            const string TABLE__ITEM_EXTRA = "item_extra";
            const string TABLE__ARTWORK_INFO = "artwork_info";

            /// <summary>
            /// GetItemStats reads these from item_stats; user_rating is divided by 20 there, and
            /// liked_state is read only when the schema has it.
            /// </summary>
            const string COL__PLAY_COUNT_USER = "play_count_user";
            const string COL__USER_RATING = "user_rating";
            const string COL__LIKED_STATE = "liked_state";

            const string COL__TITLE = "title";
            const string COL__COMMENT = "comment";
            const string COL__LOCATION = "location";
            const string COL__MEDIA_KIND = "media_kind";
            /// <summary>
            /// Stored on each track as artwork_cache_id, while GetMediaInfoDict separately keys
            /// artwork_info rows by their cache_id column.
            /// </summary>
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

            /// <summary>
            /// These are artwork_info columns; the four sub_rect columns are only read when the
            /// reader reports more than five fields.
            /// </summary>
            const string COL__CACHE_ID = "cache_id";
            const string COL__LENGTH = "length";
            const string COL__FORMAT_ID = "format_id";
            const string COL__OFFSET = "offset";
            const string COL__EXTRA_LENGTH = "extra_length";
            const string COL__SUB_RECT_WIDTH = "sub_rect_width";
            const string COL__SUB_RECT_HEIGHT = "sub_rect_height";
            const string COL__SUB_RECT_ORIGIN_X = "sub_rect_origin_x";
            const string COL__SUB_RECT_ORIGIN_Y = "sub_rect_origin_y";

            //iTunes Library columns
            const string TABLE__CONTAINER = "container";
            /// <summary>
            /// db_info supplies primary_container_pid, which GetPlaylists uses to pick out the
            /// master playlist and drop it from the result.
            /// </summary>
            const string TABLE__DB_INFO = "db_info";

            const string COL__CONTAINER_PID = "container_pid";
            const string COL__IS_HIDDEN = "is_hidden";
            const string COL__SMART_IS_DYNAMIC = "smart_is_dynamic";
            const string COL__SMART_IS_GENIUS = "smart_is_genius";
            const string COL__SMART_IS_FOLDER = "smart_is_folder";
            const string COL__SMART_IS_FILTERED = "smart_is_filtered";
            const string COL__SMART_IS_LIMITED = "smart_is_limited";
            const string COL__NAME = "name";
            const string COL__PRIMARY_CONTAINER_PID = "primary_container_pid";


        #endregion

        /// <summary>
        /// Only stores the device manager and database path; no file is touched until
        /// ParseMediaLibrary runs, and every pass reopens the path on its own.
        /// </summary>
        public MPMediaLibraryParseriOS5(IEDeviceDatabaseManager parentDDM, string mediaLibraryPath) {
            _parentDDM = parentDDM;
            _libPath = mediaLibraryPath;
        }

        /// <summary>
        /// This method will parse an MPMediaLibrary database and add the tracks to the parent DDM media collection.
        /// </summary>
        public void ParseMediaLibrary() {
            // A missing database is the only failure that escapes to the caller; every later error
            // is captured and reported instead of thrown.
            if (!File.Exists(_libPath)) {
                throw new Exception(("Media library doesn't exist"));
            }

            try {
                try {
                    // Caught separately so that a failure midway keeps the rows already read into
                    // _libraryDict, and the enrichment passes below still run on them.
                    GetRawLibraryItems();
                } catch(Exception e) {
                    Utilities.BugTracker.CaptureException(e);
                }

                // GetItemExtras sets fileNameOnDevice, which GetBaseLocation needs to build
                // fileSource, so GetItemExtras must come first. GetLocationKind sets fileType,
                // which the purchases merge below copies.
                if (_libraryDict.Count > 0) {
                    GetItemExtras();
                    GetItemArtist();
                    GetItemAlbum();
                    GetItemGenre();
                    GetItemComposer();
                    GetItemLyrics();
                    GetItemStats();

                    GetBaseLocation();
                    GetLocationKind();
                }
                
                    
                // Library tracks are added before ringtones and voice memos, and before the
                // purchases merge, so that merge can find them by id.
                this._parentDDM.MediaCollection.MediaTracks.AddRange(_libraryDict.Values);
                List<MPMediaTrack> ringtones;
                try {
                    // A ringtone failure is only written to the console; the library tracks
                    // already added stay in place and parsing continues.
                    ringtones = new MPRingtonesParser(_parentDDM).GetRingtones();
                    if (ringtones.Count > 0) {
                        _parentDDM.MediaCollection.MediaTracks.AddRange(ringtones);
                        MPMediaPlaylist ringtonePlaylist = new MPMediaPlaylist(_parentDDM, MPMediaPlaylistType.Ringtones);
                        ringtonePlaylist.isCategoryPlaylistType = true;
                        // The ringtone playlist takes its name from the enum value's ToString,
                        // whereas the voice memo playlist below gets a fixed display name.
                        ringtonePlaylist.name = ringtonePlaylist.categoryPlaylistType.ToString();
                        categoryPlaylists.Add(ringtonePlaylist);
                    }
                } catch (Exception e) {
                    System.Console.WriteLine(("Unable to parse ringtones.  Error code: \n" + e.ToString()));
                }

                List<MPMediaTrack> voiceMemos;
                try {
                    voiceMemos = new MPVoiceMemoParser(_parentDDM).GetVoiceMemos();
                    
                    if (voiceMemos.Count > 0) {
                        _parentDDM.MediaCollection.MediaTracks.AddRange(voiceMemos);
                        MPMediaPlaylist voiceMemoPlaylist = new MPMediaPlaylist(_parentDDM, MPMediaPlaylistType.VoiceMemos);
                        voiceMemoPlaylist.isCategoryPlaylistType = true;
                        voiceMemoPlaylist.name = "Voice Memos";
                        categoryPlaylists.Add(voiceMemoPlaylist);
                    }
                } catch (Exception e) {
                    // Unlike a ringtone failure, a voice memo failure is also shown to the user
                    // and reported to the bug tracker.
                    Snack.QueueMessage(e, false);
                    System.Console.WriteLine(("Unable to parse voice memos.  Error code: \n" + e.ToString()));
                    Utilities.BugTracker.CaptureException(e);
                }
                

                //We then parse after voice memos so that we don't add voicememos in downloaded and purchased playlists
                List<MPMediaTrack> purchasedTracks = new MPPurchasesParser(_parentDDM).GetPurchases();
                // For each purchased track, the first collection track with the same trackIDNum
                // hands over its fileType and is removed, so the purchase replaces it instead of
                // duplicating it. Example: library track 42 and purchased track 42 leave one track
                // 42, the purchased object, carrying the library track's fileType. This loop has
                // no try of its own, so a failure here skips playlists and artwork through the
                // outer catch.
                foreach (MPMediaTrack purchasedTrack in purchasedTracks) {
                    foreach (MPMediaTrack libTrack in this._parentDDM.MediaCollection.MediaTracks) {
                        if (purchasedTrack.trackIDNum == libTrack.trackIDNum) {
                            purchasedTrack.fileType = libTrack.fileType;
                            _parentDDM.MediaCollection.MediaTracks.Remove(libTrack);
                            // The inner loop must end at once, because continuing a foreach over a
                            // List after Remove would throw InvalidOperationException.
                            break;
                        }
                    }
                }

                _parentDDM.MediaCollection.MediaTracks.AddRange(purchasedTracks);
                // Sorting happens only after every source (library, ringtones, voice memos and
                // purchases) has been merged.
                _parentDDM.MediaCollection.SortMediaTracks();
                
                _parentDDM.MediaCollection.MediaPlaylists = new List<MPMediaPlaylist>();
                // MediaPlaylists now refers to the categoryPlaylists list itself, so the AddRange
                // below also grows that list, and the empty list made on the previous line is
                // dropped.
                _parentDDM.MediaCollection.MediaPlaylists = categoryPlaylists;
                _parentDDM.MediaCollection.MediaPlaylists.AddRange(GetPlaylists());
                _parentDDM.MediaCollection.SortMediaPlaylists();
                
                try {
                    // GetMediaInfoDict catches its own errors and returns null, in which case
                    // MediaArtwork is set to null rather than left as it was.
                    _parentDDM.MediaCollection.MediaArtwork = GetMediaInfoDict();
                } catch (Exception e) {
                    Utilities.BugTracker.CaptureException(e);
                }
            } catch (Exception e) {
                Utilities.BugTracker.CaptureException(e);
            }
        }

        /// <summary>
        /// Reads a column by name and returns null when the indexer throws IndexOutOfRangeException
        /// for an unknown name; unlike SafeSQLOrdRead, it returns a DBNull value as is.
        /// </summary>
        private object SafeSQLRead(SQLiteDataReader sqlReader, string colStr) {
            object result = null;
            try {
                result = sqlReader[colStr];
            } catch (IndexOutOfRangeException) {
            }

            return result;
        }

        /// <summary>
        /// -1 is the marker for a column the reader lacks; every ordinal-based reader below checks
        /// for it, so an ordinal from here can be passed on without a separate check.
        /// </summary>
        private int SafeSQLGetOrdinal(SQLiteDataReader sqlReader, string colName) {
            int result = -1;
            try {
                result =  sqlReader.GetOrdinal(colName);
            } catch (Exception) { }
            return result;
        }

        /// <summary>
        /// Maps both a missing column and SQL NULL to null, so callers only have to test for one
        /// value.
        /// </summary>
        private object SafeSQLOrdRead(SQLiteDataReader sqlReader, int ordinal) {
            if (ordinal < 0) return null;
            object result = sqlReader[ordinal];
            if (result == DBNull.Value) return null;
            return result;
        }

        /// <summary>
        /// Returns 0 for a missing column, for NULL, and for any value Convert.ToInt32 rejects,
        /// such as non-numeric text or a long above int.MaxValue.
        /// </summary>
        private int SafeSQLOrdReadInt(SQLiteDataReader sqlReader, int ordinal) {
            if (ordinal < 0) return 0;
            object resultObj = sqlReader[ordinal];
            if (resultObj == DBNull.Value) return 0;

            int result = 0;
            try {
                result = Convert.ToInt32(resultObj);
            } catch { }
            return result;
        }

        /// <summary>
        /// Works like SafeSQLOrdReadInt but widened to 64 bits, so large values such as artwork
        /// cache ids are kept; failed conversions still become 0.
        /// </summary>
        private long SafeSQLOrdReadLong(SQLiteDataReader sqlReader, int ordinal) {
            if (ordinal < 0) return 0;
            object resultObj = sqlReader[ordinal];
            if (resultObj == DBNull.Value) return 0;

            long result = 0;
            try {
                result = Convert.ToInt64(resultObj);
            } catch { }
            return result;
        }

        /// <summary>
        /// Get base iTunes Track Info from Media Library's 'item' table
        /// </summary>
        private void GetRawLibraryItems() {
            // The connection comes back through the ref argument so it can be closed after
            // reading; it stays null when the item table is missing.
            SQLiteConnection sqlConn = null;
            SQLiteDataReader sqlReader = null;
            if (Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ITEM)) {
                sqlReader = Utilities.ParserUtilities.LoadSQLiteReader(_libPath, TABLE__ITEM, ref sqlConn);
            }
            if (sqlReader != null) {
                // Ordinals are found once before the loop; an id column missing from this schema
                // reads as null, which is then handed to PolishRawSQLLong.
                int itemPidOrd = SafeSQLGetOrdinal(sqlReader, COL__ITEM_PID);
                int itemArtistPidOrd = SafeSQLGetOrdinal(sqlReader, COL__ITEM_ARTIST_PID);
                int albumPidOrd = SafeSQLGetOrdinal(sqlReader, COL__ALBUM_PID);
                int composerPidOrd = SafeSQLGetOrdinal(sqlReader, COL__COMPOSER_PID);
                int baseLocationIdOrd = SafeSQLGetOrdinal(sqlReader, COL__BASE_LOCATION_ID);
                int locationKindIdOrd = SafeSQLGetOrdinal(sqlReader, COL__LOCATION_KIND_ID);
                int categoryIdOrd = SafeSQLGetOrdinal(sqlReader, COL__CATEGORY_ID);
                int trackNumIdOrd = SafeSQLGetOrdinal(sqlReader, COL__TRACK_NUMBER);
                int discNumIdOrd = SafeSQLGetOrdinal(sqlReader, COL__DISC_NUMBER);
                int genreIdOrd = SafeSQLGetOrdinal(sqlReader, COL__GENRE_ID);
                

                while (sqlReader.Read()) {
                    // One track is made per item row, holding only ids and numbers; names and
                    // details are attached later by the Get* passes, which look tracks up by pid.
                    MPMediaTrack track = new MPMediaTrack(_parentDDM, MPDatabaseType.MediaLibrarySqlite);
                    long itemPid = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, itemPidOrd));
                    track.trackIDNum = itemPid;
                    track.item_artist_pid = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, itemArtistPidOrd));
                    track.album_pid = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, albumPidOrd));
                    track.composer_pid = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, composerPidOrd));
                    track.base_location_id = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, baseLocationIdOrd));
                    track.location_kind_id = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, locationKindIdOrd));
                    track.category_id = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, categoryIdOrd));

                    long trackNum = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, trackNumIdOrd));
                    try {
                        // Convert.ToInt32 throws OverflowException for a long outside the int
                        // range, and the catch leaves trackNumberInAlbum at its prior value; the
                        // disc number below is handled the same way.
                        track.trackNumberInAlbum = Convert.ToInt32(trackNum);
                    } catch { }


                    long discNum = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, discNumIdOrd));
                    try {
                        track.discNumber = Convert.ToInt32(discNum);
                    } catch { }

                    //This isn't technically a genre for media lib iOS9+ - want to try to match one straight from the DB 
                    track.genre_id = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader, genreIdOrd));
                    //characteristics resolved later, that's why we save trackIDnum
                    _libraryDict[track.trackIDNum] = track;

                }
            }
            if (sqlConn != null) sqlConn.Close();
        }

        /// <summary>
        /// This function goes through the existing _libraryDict to assign the artist, album, composer strings
        /// </summary>
        private void SetFieldsFromDictionaryValues(Dictionary<long, string> itemDict, string varName) {
            // Each call walks every track and picks the field to set from the varName string; a
            // varName not listed here changes nothing.
            foreach (MPMediaTrack track in _libraryDict.Values) {
                if (varName.Equals("artist")) {
                    // TryGetValue assigns the out field even on a miss, so a track whose id has no
                    // entry ends up with a null artist, overwriting any earlier value. The
                    // continue is reached either way.
                    if (itemDict.TryGetValue(track.item_artist_pid, out track.artist)) continue;
                    continue;
                }
                if (varName.Equals("album")) {
                    if (itemDict.TryGetValue(track.album_pid, out track.album)) continue;
                    continue;
                }
                if (varName.Equals("composer")) {
                    if (itemDict.TryGetValue(track.composer_pid, out track.composer)) continue;
                    continue;
                }
                if (varName.Equals("genre")) {
                    if (itemDict.TryGetValue(track.genre_id, out track.genre)) continue;
                    continue;
                }
                if (varName.Equals("locationKind")) {
                    // Writes the location kind text into fileType, which ParseMediaLibrary later
                    // copies onto matching purchased tracks.
                    itemDict.TryGetValue(track.location_kind_id, out track.fileType);
                    continue;
                }
            }
        }
        

        /// <summary>
        /// Gets Track Artist info for each media item by linking a track's itemArtistPid with the 'item_artist_pid' col in the
        /// 'item_artist' Db - cycle through the collated Library Dict and set each track's artist
        /// </summary>
        private bool GetItemArtist() {
            // Maps item_artist_pid to the artist text; returns false without touching any track
            // when the table is absent.
            Dictionary<long, string> itemArtistDict = new Dictionary<long,string>();
            SQLiteConnection conn_ItemArtist = null;
            SQLiteCommand cmd_ItemArtist = null;
            SQLiteDataReader sqlReader_ItemArtist = null;

            if (!Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ITEM_ARTIST)) return false;
            sqlReader_ItemArtist = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ITEM_ARTIST, ref conn_ItemArtist, ref cmd_ItemArtist);
            // The second argument names the text column, and TABLE__ITEM_ARTIST works there
            // because its string equals the item_artist column name.
            Utilities.ParserUtilities.GetValidTextualField(ref itemArtistDict, COL__ITEM_ARTIST_PID, TABLE__ITEM_ARTIST, sqlReader_ItemArtist); 
            Utilities.ParserUtilities.SQLDisposeClose(conn_ItemArtist, cmd_ItemArtist);
            SetFieldsFromDictionaryValues(itemArtistDict, "artist");
            return true;
        }

        /// <summary>
        /// Follows the same pattern as GetItemArtist, mapping album_pid to album text; the table
        /// constant again stands in for the text column name.
        /// </summary>
        private bool GetItemAlbum() {
            Dictionary<long, string> itemAlbumDict = new Dictionary<long, string>();
            SQLiteConnection conn_ItemArtist = null;
            SQLiteCommand cmd_ItemArtist = null;
            SQLiteDataReader sqlReader_ItemArtist = null;

            if (!Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ALBUM)) return false;
            sqlReader_ItemArtist = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ALBUM, ref conn_ItemArtist, ref cmd_ItemArtist);
            Utilities.ParserUtilities.GetValidTextualField(ref itemAlbumDict, COL__ALBUM_PID, TABLE__ALBUM, sqlReader_ItemArtist); 
            Utilities.ParserUtilities.SQLDisposeClose(conn_ItemArtist, cmd_ItemArtist);
            SetFieldsFromDictionaryValues(itemAlbumDict, "album");
            return true;
        }

        /// <summary>
        /// Follows the same pattern, mapping composer_pid to composer text through the composer
        /// table.
        /// </summary>
        private bool GetItemComposer() {
            Dictionary<long, string> itemComposerDict = new Dictionary<long, string>();
            SQLiteConnection conn_ItemArtist = null;
            SQLiteCommand cmd_ItemArtist = null;
            SQLiteDataReader sqlReader_ItemArtist = null;

            if (!Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__COMPOSER)) return false;
            sqlReader_ItemArtist = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__COMPOSER, ref conn_ItemArtist, ref cmd_ItemArtist);
            Utilities.ParserUtilities.GetValidTextualField(ref itemComposerDict, COL__COMPOSER_PID, TABLE__COMPOSER, sqlReader_ItemArtist); 
            Utilities.ParserUtilities.SQLDisposeClose(conn_ItemArtist, cmd_ItemArtist);
            SetFieldsFromDictionaryValues(itemComposerDict, "composer");
            return true;
        }

        /// <summary>
        /// Genre ids come from item.genre_id, which SetFieldsFromDictionaryValues matches against
        /// the genre_id column of the genre table.
        /// </summary>
        private bool GetItemGenre() {
            Dictionary<long, string> itemGenreDict = new Dictionary<long, string>();
            SQLiteConnection conn_ItemArtist = null;
            SQLiteCommand cmd_ItemArtist = null;
            SQLiteDataReader sqlReader_ItemArtist = null;

            if (!Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__GENRE)) return false;
            sqlReader_ItemArtist = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__GENRE, ref conn_ItemArtist, ref cmd_ItemArtist);
            Utilities.ParserUtilities.GetValidTextualField(ref itemGenreDict, COL__GENRE_ID, TABLE__GENRE, sqlReader_ItemArtist); 
            Utilities.ParserUtilities.SQLDisposeClose(conn_ItemArtist, cmd_ItemArtist);
            SetFieldsFromDictionaryValues(itemGenreDict, "genre");
            return true;
        }

        /// <summary>
        /// Unlike the artist, album, composer and genre passes, this one passes the text column
        /// explicitly as COL__KIND, because that name differs from the table name.
        /// </summary>
        private bool GetLocationKind() {
            Dictionary<long, string> locationKindDict = new Dictionary<long, string>();
            SQLiteConnection conn_ItemArtist = null;
            SQLiteCommand cmd_ItemArtist = null;
            SQLiteDataReader sqlReader_ItemArtist = null;

            if (!Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__LOCATION_KIND)) return false;
            sqlReader_ItemArtist = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__LOCATION_KIND, ref conn_ItemArtist, ref cmd_ItemArtist);
            Utilities.ParserUtilities.GetValidTextualField(ref locationKindDict, COL__LOCATION_KIND_ID, COL__KIND, sqlReader_ItemArtist); 
            Utilities.ParserUtilities.SQLDisposeClose(conn_ItemArtist, cmd_ItemArtist);
            SetFieldsFromDictionaryValues(locationKindDict, "locationKind");
            return true;
        }

        /// <summary>
        /// Reads lyrics rows directly instead of building a map, since they are keyed by item_pid
        /// and attach straight onto tracks. It returns true even when the table is missing.
        /// </summary>
        private bool GetItemLyrics() {
            
            SQLiteConnection conn_ItemLyric = null;
            SQLiteCommand cmd_ItemLyric = null;
            SQLiteDataReader sqlReader_ItemLyric = null;
                        
            if (Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__LYRICS)) {
                sqlReader_ItemLyric = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__LYRICS, ref conn_ItemLyric, ref cmd_ItemLyric);
            }
            
            if (sqlReader_ItemLyric != null) {
                int itemPidOrd = SafeSQLGetOrdinal(sqlReader_ItemLyric, COL__ITEM_PID);
                int lyricOrd = SafeSQLGetOrdinal(sqlReader_ItemLyric, COL__LYRICS);
                while (sqlReader_ItemLyric.Read()) {
                    // The unboxing cast requires item_pid to be read as a boxed long; rows whose
                    // pid is not in _libraryDict are skipped.
                    long itemPid = (long)SafeSQLOrdRead(sqlReader_ItemLyric, itemPidOrd);
                    string lyric = Utilities.ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader_ItemLyric, lyricOrd));
                    if (_libraryDict.ContainsKey(itemPid)) _libraryDict[itemPid].lyrics = lyric;    
                }
            }
    
            Utilities.ParserUtilities.SQLDisposeClose(conn_ItemLyric, cmd_ItemLyric);
            return true;
        }

        /// <summary>
        /// Builds fileSource by joining a base path with the file name from item_extra, so it must
        /// run after GetItemExtras. Example: base path "dir" and fileNameOnDevice "x.m4a" give
        /// "dir/x.m4a".
        /// </summary>
        private bool GetBaseLocation() {
            Dictionary<long, string> itemBaseDict = new Dictionary<long,string>();
            SQLiteConnection conn_ItemArtist = null;
            SQLiteCommand cmd_ItemArtist = null;
            SQLiteDataReader sqlReader_ItemArtist = null;


            if (!Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__BASE_LOCATION)) return false;
            sqlReader_ItemArtist = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__BASE_LOCATION, ref conn_ItemArtist, ref cmd_ItemArtist);
            Utilities.ParserUtilities.GetValidTextualField(ref itemBaseDict, COL__BASE_LOCATION_ID, COL__PATH, sqlReader_ItemArtist); 
            Utilities.ParserUtilities.SQLDisposeClose(conn_ItemArtist, cmd_ItemArtist);
            foreach (MPMediaTrack track in _libraryDict.Values) {
                // A track with base_location_id 0, no file name, or an id missing from
                // base_location keeps whatever fileSource it already had.
                if (track.base_location_id != 0 && !String.IsNullOrEmpty(track.fileNameOnDevice) 
                        && itemBaseDict.ContainsKey(track.base_location_id) 
                        && track.fileNameOnDevice != null)
                    track.fileSource = (itemBaseDict[track.base_location_id] + "/" + track.fileNameOnDevice);
            }
            return true;
        }


        /// <summary>
        /// Gets stats for all traks in Library, linking them using ItemPID, and filling in the device-specific info
        /// </summary>
        private bool GetItemStats() {
            // Everything, including opening the reader, sits in one try, so any failure ends the
            // pass and returns false; stats already written to earlier tracks are kept.
            SQLiteConnection conn_ItemStat = null;
            SQLiteCommand cmd_ItemStat = null;
            SQLiteDataReader sqlReader_ItemStat = null;

            //GET STATS 
            try {
                if (Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ITEM_STATS)) {
                    sqlReader_ItemStat = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ITEM_STATS, ref conn_ItemStat, ref cmd_ItemStat);
                }

                if (sqlReader_ItemStat != null) {
                    string[] cols = sqlReader_ItemStat.GetValues().AllKeys;
                    int itemPidOrd = SafeSQLGetOrdinal(sqlReader_ItemStat, COL__ITEM_PID);
                    int playCountOrd = SafeSQLGetOrdinal(sqlReader_ItemStat, COL__PLAY_COUNT_USER);
                    int ratingOrd = SafeSQLGetOrdinal(sqlReader_ItemStat, COL__USER_RATING);
                    int likedStateOrd = SafeSQLGetOrdinal(sqlReader_ItemStat, COL__LIKED_STATE);
                    while (sqlReader_ItemStat.Read()) {
                        long itemPid = (long)SafeSQLOrdRead(sqlReader_ItemStat, itemPidOrd);
                        if (_libraryDict.ContainsKey(itemPid)) {
                            MPMediaTrack track = _libraryDict[itemPid];
                            track.playCount = Utilities.ParserUtilities.PolishRawSQLUInt(SafeSQLOrdRead(sqlReader_ItemStat, playCountOrd));
                            // Integer division by 20 gives the rating: 100 gives 5, 60 gives 3 and
                            // 50 gives 2.
                            track.rating = Utilities.ParserUtilities.PolishRawSQLUInt(SafeSQLOrdRead(sqlReader_ItemStat, ratingOrd)) / 20;
                            // liked_state exists only in some schemas, so it is read only when
                            // found; otherwise likedState keeps its default.
                            if (likedStateOrd >= 0) {
                                track.likedState = Utilities.ParserUtilities.PolishRawSQLInt(SafeSQLOrdRead(sqlReader_ItemStat, likedStateOrd));
                            }
                        }
                    }
                }
                Utilities.ParserUtilities.SQLDisposeClose(conn_ItemStat, cmd_ItemStat);

                return true;
            } catch(Exception) {
                return false;
            }
        }

        /// <summary>
        /// Assigns base track information - milliseconds, bit rates, album track numbers, names, comments, etc
        /// </summary>
        private bool GetItemExtras() {
            // Fills the descriptive fields of tracks already in _libraryDict; rows for unknown
            // pids are ignored, and the method returns true even when the table is missing.
            SQLiteConnection sqlConn_ItemExtra = null;
            SQLiteCommand sqlCmd_ItemExtra = null;
            SQLiteDataReader sqlReader_ItemExtra = null;

            //GET Extras
            if ( Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ITEM_EXTRA)) {
                sqlReader_ItemExtra = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ITEM_EXTRA, ref sqlConn_ItemExtra, ref sqlCmd_ItemExtra);
            }

            if (sqlReader_ItemExtra != null) {
                int itemPidOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra, COL__ITEM_PID);
                int titleOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra, COL__TITLE);
                int commentOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__COMMENT);
                int mediaKindOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__MEDIA_KIND);
                int artworkCacheIdOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__ARTWORK_CACHE_ID);
                int sampleRateOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__SAMPLE_RATE);
                int totalTimeMsOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__TOTAL_TIME_MS);
                int startTimeMsOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__START_TIME_MS);
                int stopTimeMsOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__STOP_TIME_MS);
                int dateCreatedOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__DATE_CREATED);
                int isITunesUOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__IS_ITUNES_U);
                int fileSizeOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__FILE_SIZE);
                int bitRateOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__BIT_RATE);
                int relVolumeOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__RELATIVE_VOLUME);
                int bpmOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__BPM);
                int totalTrackCountOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__TRACK_COUNT);
                int totalDiscCountOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__DISC_COUNT);
                int yearOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__YEAR);
                int audioFormatOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra , COL__AUDIO_FORMAT);
                int locationOrd = SafeSQLGetOrdinal(sqlReader_ItemExtra, COL__LOCATION);
                while (sqlReader_ItemExtra.Read()) {
                    // Requires item_pid to read as a boxed long; this cast sits outside the
                    // per-row try below.
                    long itemPid = (long)SafeSQLOrdRead(sqlReader_ItemExtra, itemPidOrd);
                    if (_libraryDict.ContainsKey(itemPid)) {
                        MPMediaTrack track = _libraryDict[itemPid];
                        // There is one try per row. The first conversion that throws, for example
                        // Convert.ToUInt64 on a negative file size, leaves that field and every
                        // later field of the track at their prior values, while fields set before
                        // it stay set. Convert of a null from a missing column yields 0.
                        try {
                            track.name = Utilities.ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader_ItemExtra, titleOrd));
                            track.comment = Utilities.ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader_ItemExtra, commentOrd));
                            track.fileNameOnDevice = Utilities.ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader_ItemExtra, locationOrd));
                            track.mediaType = SafeSQLOrdReadInt(sqlReader_ItemExtra, mediaKindOrd);
                            track.artwork_cache_id = SafeSQLOrdReadLong(sqlReader_ItemExtra, artworkCacheIdOrd);
                            track.sampleRate = Convert.ToInt32(SafeSQLOrdRead(sqlReader_ItemExtra, sampleRateOrd));
                            track.timeInMillis = Convert.ToInt64(SafeSQLOrdRead(sqlReader_ItemExtra, totalTimeMsOrd));
                            track.startTimeInMillis = Convert.ToInt64(SafeSQLOrdRead(sqlReader_ItemExtra, startTimeMsOrd));
                            track.stopTimeInMillis = Convert.ToInt64(SafeSQLOrdRead(sqlReader_ItemExtra, stopTimeMsOrd));
                            // The date is read only when the column's ordinal is above zero, and a
                            // failed read leaves dateAdded unchanged.
                            if (dateCreatedOrd > 0) {
                                try {
                                    track.dateAdded = Utilities.SQLiteDataReaderExtensions.SafeGetDate(sqlReader_ItemExtra, dateCreatedOrd);
                                } catch (Exception) {}
                            }
                            
                            // The type is mapped from media_kind, and is_itunes_u is consulted
                            // only when that gives Unknown, so a known kind is never reclassified
                            // as iTunes U.
                            track.TrackType = GetMediaTrackType(track.mediaType);
                            if (track.TrackType == MPMediaTrackType.Unknown) {
                                if (SafeSQLOrdRead(sqlReader_ItemExtra, isITunesUOrd) != null && 
                                        Utilities.ParserUtilities.PolishSQLBool(SafeSQLOrdRead(sqlReader_ItemExtra, isITunesUOrd).ToString())) {
                                    track.TrackType = MPMediaTrackType.iTunesU;
                                }
                            }                            

                            // Called once TrackType is final, including the iTunes U fallback, and
                            // before the size and format fields, so a failure in those later
                            // conversions does not undo it.
                            AddCategoryPlaylist(track);

                            // Convert.ToUInt64 and Convert.ToUInt32 throw on negative values,
                            // which would stop the remaining fields of this track.
                            track.byteSize = Convert.ToUInt64(SafeSQLOrdRead(sqlReader_ItemExtra, fileSizeOrd));
                            track.bitRate = Convert.ToInt32(SafeSQLOrdRead(sqlReader_ItemExtra, bitRateOrd));
                            track.relativeVolume = Convert.ToInt64(SafeSQLOrdRead(sqlReader_ItemExtra, relVolumeOrd));
                            track.BPM = Convert.ToInt64(SafeSQLOrdRead(sqlReader_ItemExtra, bpmOrd));
                            track.totalTracksInAlbum = Convert.ToInt32(SafeSQLOrdRead(sqlReader_ItemExtra, totalTrackCountOrd));
                            track.discCount = Convert.ToInt32(SafeSQLOrdRead(sqlReader_ItemExtra, totalDiscCountOrd));
                            track.year = Convert.ToUInt32(SafeSQLOrdRead(sqlReader_ItemExtra, yearOrd));                            
                            track.audioFormat = Convert.ToInt32(SafeSQLOrdRead(sqlReader_ItemExtra, audioFormatOrd));                            

                        } catch (Exception) { }
                    }
                }
                
            }
            Utilities.ParserUtilities.SQLDisposeClose(sqlConn_ItemExtra, sqlCmd_ItemExtra);
            return true;
        }

        /// <summary>
        /// Matches media_kind exactly; any value not listed, including combinations such as 0x03,
        /// returns Unknown. Being static, it depends on no parser state.
        /// </summary>
        public static MPMediaTrackType GetMediaTrackType(int mediaKind) {
            MPMediaTrackType trackType = MPMediaTrackType.Unknown;
            switch(mediaKind) {
                case IOS5_MEDIA_TYPE__SONG:
                    trackType = MPMediaTrackType.Music;
                    break;

                case IOS5_MEDIA_TYPE__MOVIE:
                    trackType = MPMediaTrackType.Movie;
                    break;

                case IOS5_MEDIA_TYPE__PODCAST:
                    trackType = MPMediaTrackType.Podcast;
                    break;

                case IOS5_MEDIA_TYPE__VIDEO_PODCAST: //video -podcast
                    trackType = MPMediaTrackType.VideoPodcast;
                    break;

                case IOS5_MEDIA_TYPE__AUDIO_BOOK: //audiobook
                    trackType = MPMediaTrackType.AudioBook;
                    break;       

            
                case IOS5_MEDIA_TYPE__MUSIC_VIDEO: //music video
                    trackType = MPMediaTrackType.MusicVideo;
                    break;

                case IOS5_MEDIA_TYPE__TV_SHOW: //tv show
                    trackType = MPMediaTrackType.TvShow;
                    break;
            }
            return trackType;
        }

        /// <summary>
        /// Reads the artwork info table into a dictionary keyed by cache id,
        /// keeping the largest artwork entry for each cache id
        /// </summary>
        private Dictionary<long, MPMediaArtworkInfo> GetMediaInfoDict() {

            try {

                Dictionary<long, MPMediaArtworkInfo> artInfoDict = new Dictionary<long, MPMediaArtworkInfo>();

                SQLiteConnection conn_ArtworkInfo = null;
                SQLiteCommand cmd_ArtworkInfo = null;
                SQLiteDataReader sqlReader_ArtworkInfo = null;
            
                if ( Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__ARTWORK_INFO)) {
                    sqlReader_ArtworkInfo = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__ARTWORK_INFO, ref conn_ArtworkInfo, ref cmd_ArtworkInfo);
                }

                if (sqlReader_ArtworkInfo != null) {
                    int cacheIdOrd = SafeSQLGetOrdinal(sqlReader_ArtworkInfo, COL__CACHE_ID);
                    int lengthOrd = SafeSQLGetOrdinal(sqlReader_ArtworkInfo, COL__LENGTH);
                    int formatIdOrd = SafeSQLGetOrdinal(sqlReader_ArtworkInfo, COL__FORMAT_ID);
                    int offsetOrd = SafeSQLGetOrdinal(sqlReader_ArtworkInfo, COL__OFFSET);
                    int extraLengthOrd = SafeSQLGetOrdinal(sqlReader_ArtworkInfo, COL__EXTRA_LENGTH);
                    int subRectWidthOrd = SafeSQLGetOrdinal(sqlReader_ArtworkInfo, COL__SUB_RECT_WIDTH);
                    int subRectHeightOrd = SafeSQLGetOrdinal(sqlReader_ArtworkInfo, COL__SUB_RECT_HEIGHT);
                    int subRectOriginXOrd = SafeSQLGetOrdinal(sqlReader_ArtworkInfo, COL__SUB_RECT_ORIGIN_X);
                    int subRectOriginYOrd = SafeSQLGetOrdinal(sqlReader_ArtworkInfo, COL__SUB_RECT_ORIGIN_Y);

                    while (sqlReader_ArtworkInfo.Read()) {
                        // Keeps one entry per cache id, preferring the largest length. Example:
                        // rows for cache id 7 with lengths 1000, 4000 and 4000 keep the second
                        // row; the third is skipped, because an equal length does not replace the
                        // stored entry.
                        long cacheId = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader_ArtworkInfo, cacheIdOrd));
                        long artLength = Convert.ToInt64(Utilities.ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(sqlReader_ArtworkInfo, lengthOrd)));
                        if (artInfoDict.ContainsKey(cacheId)) {
                            if (artInfoDict[cacheId].length >= (ulong)artLength) continue;
                            else artInfoDict.Remove(cacheId);
                        }
                        MPMediaArtworkInfo artInfo = new MPMediaArtworkInfo();
                        artInfo.cache_id = cacheId;
                        artInfo.length = (ulong)artLength;
                        artInfo.format_id = Utilities.ParserUtilities.PolishRawSQLLong(SafeSQLOrdRead(sqlReader_ArtworkInfo, formatIdOrd));
                        artInfo.offset = Convert.ToUInt64(Utilities.ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(sqlReader_ArtworkInfo, offsetOrd)));
                        artInfo.extra_length = Convert.ToUInt32(Utilities.ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(sqlReader_ArtworkInfo, extraLengthOrd)));
                        // The sub-rectangle columns are read only when the reader reports more
                        // than five fields; otherwise those fields keep their defaults.
                        if (sqlReader_ArtworkInfo.FieldCount > 5) {
                            artInfo.sub_rect_width = Convert.ToUInt32(Utilities.ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(sqlReader_ArtworkInfo, subRectWidthOrd)));
                            artInfo.sub_rect_height = Convert.ToUInt32(Utilities.ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(sqlReader_ArtworkInfo, subRectHeightOrd)));
                            artInfo.sub_rect_origin_x = Convert.ToUInt32(Utilities.ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(sqlReader_ArtworkInfo, subRectOriginXOrd)));
                            artInfo.sub_rect_origin_y = Convert.ToUInt32(Utilities.ParserUtilities.PolishRawSQLObj(SafeSQLOrdRead(sqlReader_ArtworkInfo, subRectOriginYOrd)));
                        }
                        artInfoDict[cacheId] = artInfo;                    
                    }
                    // The connection is closed inside this branch, after all rows have been read.
                    Utilities.ParserUtilities.SQLDisposeClose(conn_ArtworkInfo, cmd_ArtworkInfo);
                }
                return artInfoDict;
            } catch (Exception e) {
                Utilities.BugTracker.CaptureException(e);
                // Any failure drops the partial map, reports the exception to the bug tracker and
                // returns null.
                return null;
            }
            
        }

        /// <summary>
        /// Decodes a blob of packed 8-byte integers, which BinaryReader reads little-endian, into
        /// item pids in stored order. A 24-byte blob gives three pids. A trailing piece shorter
        /// than 8 bytes makes ReadInt64 throw, which is logged as a warning and keeps the pids read
        /// before it. A null blob fails in the MemoryStream constructor and yields an empty list.
        /// </summary>
        private List<long> ParseContainerItemPIDData(object data) {
            List<long> results = new List<long>();
            try {
                using (var ms = new System.IO.MemoryStream((byte[])data)) {
                    using (var reader = new BinaryReader(ms)) {
                        while (reader.BaseStream.Position < reader.BaseStream.Length) {
                            long pid = reader.ReadInt64();
                            results.Add(pid);
                        }
                    }
                }
            } catch (Exception e) {
                Utilities.BugTracker.CaptureException(e, SharpRaven.Data.ErrorLevel.Warning);
            }
            return results;
        }

        /// <summary>
        /// Parses media library playlists from the database
        /// </summary>
        /// <returns>An array of the Library playlists</returns>
        private List<MPMediaPlaylist> GetPlaylists() {

            // Keyed by container_pid so that track lists and the master playlist can be matched to
            // it; a duplicate pid keeps the last row.
            Dictionary<long, MPMediaPlaylist> playlists = new Dictionary<long, MPMediaPlaylist>();

            SQLiteConnection sqlConn_Container = null;
            SQLiteCommand sqlCmd_Container = null;
            SQLiteDataReader sqlReader_Container = null;
            if ( Utilities.ParserUtilities.SQLDatabaseContainsTable(_libPath, TABLE__CONTAINER)) {
                sqlReader_Container = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__CONTAINER, ref sqlConn_Container, ref sqlCmd_Container);                
            }

            if (sqlReader_Container != null) {
                int isHiddenOrd = SafeSQLGetOrdinal(sqlReader_Container, COL__IS_HIDDEN);
                int containerPidOrd = SafeSQLGetOrdinal(sqlReader_Container, COL__CONTAINER_PID);
                int smartIsDynamicOrd = SafeSQLGetOrdinal(sqlReader_Container, COL__SMART_IS_DYNAMIC);
                int smartIsGeniusOrd = SafeSQLGetOrdinal(sqlReader_Container, COL__SMART_IS_GENIUS);
                int smartIsFolderOrd = SafeSQLGetOrdinal(sqlReader_Container, COL__SMART_IS_FOLDER);
                int smartisFilteredOrd = SafeSQLGetOrdinal(sqlReader_Container, COL__SMART_IS_FILTERED);
                int smartIsLimitedOrd = SafeSQLGetOrdinal(sqlReader_Container, COL__SMART_IS_LIMITED);
                int nameOrd = SafeSQLGetOrdinal(sqlReader_Container, COL__NAME);
                while (sqlReader_Container.Read()) {
                    MPMediaPlaylist playlist = new MPMediaPlaylist(_parentDDM, MPMediaPlaylistType.User);
                    playlist.containerPID = Convert.ToInt64(SafeSQLOrdRead(sqlReader_Container, containerPidOrd));
                    try {
                        // A hidden container is skipped entirely. If any flag read throws, for
                        // instance ToString on a null from a missing column, the remaining flags
                        // stay false and the container is still named and kept as a user playlist.
                        playlist.isHidden = Utilities.ParserUtilities.PolishSQLBool(SafeSQLOrdRead(sqlReader_Container, isHiddenOrd).ToString());
                        if (playlist.isHidden) continue;
                        bool isSmartDynamic = Utilities.ParserUtilities.PolishSQLBool(SafeSQLOrdRead(sqlReader_Container, smartIsDynamicOrd).ToString());
                        bool isSmartGenius = Utilities.ParserUtilities.PolishSQLBool(SafeSQLOrdRead(sqlReader_Container, smartIsGeniusOrd).ToString());
                        bool isSmartFolder = Utilities.ParserUtilities.PolishSQLBool(SafeSQLOrdRead(sqlReader_Container, smartIsFolderOrd).ToString());
                        bool isSmartFiltered = Utilities.ParserUtilities.PolishSQLBool(SafeSQLOrdRead(sqlReader_Container, smartisFilteredOrd).ToString());
                        bool isSmartLimited = Utilities.ParserUtilities.PolishSQLBool(SafeSQLOrdRead(sqlReader_Container, smartIsLimitedOrd).ToString());
                        // Any of the five smart flags marks the playlist as smart, but only the
                        // dynamic and genius flags change its type, and genius wins when both are
                        // set.
                        playlist.isSmartPlaylist = isSmartDynamic | isSmartGenius | isSmartFolder | isSmartFiltered | isSmartLimited;
                        if (isSmartDynamic) {
                            playlist.categoryPlaylistType = MPMediaPlaylistType.Smart;
                        }
                        if (isSmartGenius) {
                            playlist.categoryPlaylistType = MPMediaPlaylistType.Genius;
                        }
                    } catch (Exception) {}
                    playlist.name = Utilities.ParserUtilities.ConvertSQLToString(SafeSQLOrdRead(sqlReader_Container, nameOrd));                    
                    // The name checks run after the flag checks, so a container named Voice Memos
                    // or Purchased takes that type even if it was marked Smart or Genius, and then
                    // passes the filter below.
                    if (playlist.name == "Voice Memos") {
                       playlist.categoryPlaylistType = MPMediaPlaylistType.VoiceMemos;
                    } else if (playlist.name == "Purchased") {
                        playlist.categoryPlaylistType = MPMediaPlaylistType.Purchased;
                    }
                    // Containers named Podcasts, and Smart or Genius containers, are left out;
                    // smart folders and filtered or limited lists stay in as user playlists with
                    // isSmartPlaylist set.
                    if (playlist.name != "Podcasts" && playlist.categoryPlaylistType != MPMediaPlaylistType.Genius && playlist.categoryPlaylistType != MPMediaPlaylistType.Smart) playlists[playlist.containerPID] = playlist;
                }
                
            }
            Utilities.ParserUtilities.SQLDisposeClose(sqlConn_Container, sqlCmd_Container);
            // Tracks are attached before the master list is found, so the master playlist object
            // also gets its track ids even though it is dropped from the result.
            AddTracksToPlaylists(playlists);
            
            // Reopens the database on db_info without the table check used above; when the reader
            // comes back null, this step is skipped.
            sqlReader_Container = Utilities.ParserUtilities.SQLConnectCommandExecute(_libPath, TABLE__DB_INFO, ref sqlConn_Container, ref sqlCmd_Container);                
            if (sqlReader_Container != null) {
                int primaryPlaylistOrd = SafeSQLGetOrdinal(sqlReader_Container, COL__PRIMARY_CONTAINER_PID);
                while (sqlReader_Container.Read()) {
                    // dynamic lets ContainsKey bind at run time to the boxed value's type. The
                    // first row whose primary pid matches a kept playlist marks that playlist as
                    // master and removes it from the returned list.
                    dynamic primaryPID = SafeSQLOrdRead(sqlReader_Container, primaryPlaylistOrd);
                    if (!ReferenceEquals(primaryPID, null) && !ReferenceEquals(primaryPID, DBNull.Value)) {
                        if (playlists.ContainsKey(primaryPID)) {
                            playlists[primaryPID].isMasterList = true;
                            playlists.Remove(primaryPID);
                            break;
                        }
                    }
                }
            }
            
            Utilities.ParserUtilities.SQLDisposeClose(sqlConn_Container, sqlCmd_Container);

            return new List<MPMediaPlaylist>(playlists.Values);
        }

        private void AddTracksToPlaylists(Dictionary<long, MPMediaPlaylist> containerDict) {
            // Opens its own connection to check which schema holds playlist membership, then hands
            // that connection to one of the two readers.
            using (var conn = new SQLiteConnection(Utilities.ParserUtilities.SqliteConnectionString(_libPath))) {
                conn.Open();

                //use iOS7-10 table if it exists!
                if (Utilities.SQLiteHelper.TableExists("container_item", conn)) {
                    // container_item stores one row per playlist entry, whereas the legacy
                    // container_items table packs all entries of a playlist into item_pid_data.
                    IOS10AddTracksToPlaylists(conn, containerDict);
                } else {
                    LegacyAddTracksToPlaylists(conn, containerDict);
                }
            }
        }

        private void IOS10AddTracksToPlaylists(SQLiteConnection conn, Dictionary<long, MPMediaPlaylist> containerDict) {
            using (var tracksCommand = new SQLiteCommand("SELECT * FROM container_item", conn))
            using (var tracksReader = tracksCommand.ExecuteReader()) {
                // Rows are grouped first because membership arrives as one row per entry; item
                // order follows the order in which the query returns rows.
                var trackDict = new Dictionary<long, List<long>>();
                while (tracksReader.Read()) {
                    long containerPid = Utilities.ParserUtilities.PolishRawSQLLong(tracksReader[COL__CONTAINER_PID]);
                    long itemPid = Utilities.ParserUtilities.PolishRawSQLLong(tracksReader[COL__ITEM_PID]);

                    if (!trackDict.ContainsKey(containerPid)) {
                        trackDict[containerPid] = new List<long>();
                    }
                    trackDict[containerPid].Add(itemPid);
                }

                // Groups for containers not in containerDict, such as hidden, smart, genius or
                // Podcasts containers, are dropped.
                foreach (long containerPid in trackDict.Keys) {
                    if (containerDict.ContainsKey(containerPid)) {
                        MPMediaPlaylist playlist = containerDict[containerPid];
                        // numberOfTracks always equals the array length, so a pid that appears in
                        // several rows is counted once per row.
                        playlist.trackIDs = trackDict[containerPid].ToArray();
                        playlist.numberOfTracks = playlist.trackIDs.Length;
                    }
                }
            }
        }

        private void LegacyAddTracksToPlaylists(SQLiteConnection conn, Dictionary<long, MPMediaPlaylist> containerDict) {
            using (var tracksCommand = new SQLiteCommand("SELECT * FROM container_items", conn))
            using (var tracksReader = tracksCommand.ExecuteReader()) {
                while (tracksReader.Read()) {
                    long containerPid = Utilities.ParserUtilities.PolishRawSQLLong(tracksReader[COL__CONTAINER_PID]);
                    // PolishRawSQLByte turns the column value into the byte array that
                    // ParseContainerItemPIDData decodes into pids.
                    byte[] itemPidData = Utilities.ParserUtilities.PolishRawSQLByte(tracksReader["item_pid_data"]);

                    if (containerDict.ContainsKey(containerPid)) {
                        MPMediaPlaylist playlist = containerDict[containerPid];
                        // Each matching row replaces trackIDs, so if a container appears in
                        // several rows only the last one is kept.
                        playlist.trackIDs = ParseContainerItemPIDData(itemPidData).ToArray();
                        playlist.numberOfTracks = playlist.trackIDs.Length;
                    }
                }
            }
        }
    }
}
