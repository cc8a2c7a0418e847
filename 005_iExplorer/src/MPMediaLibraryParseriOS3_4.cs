/*
 * Builds the parent DDM's media collection from the iOS 3 and 4 SQLite databases. GetItems must
 * run first: it builds each track from Library.itdb and stores it in _libraryDict under its pid.
 * GetLocations and GetStats then fill in tracks by looking up that key, and they skip rows whose
 * item is not there. Every table is read through ForEachRow, which turns a missing database or
 * table into zero rows. Playlists are built last, on top of the category playlists gathered per
 * track.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// Parses the iOS 3 and 4 media library (iTunes Library.itlp): tracks and playlists from
    /// Library.itdb, play counts and ratings from Dynamic.itdb, file locations from Locations.itdb.
    /// Columns are read by name, so one a database lacks reads as 0 or null.
    /// </summary>
    public sealed class MPMediaLibraryParseriOS3_4 : MPMediaLibraryParserBase
    {
        private readonly string _dynamicPath;
        private readonly string _locationsPath;

        public MPMediaLibraryParseriOS3_4(IEDeviceDatabaseManager parentDDM, string libraryPath, string dynamicPath, string locationsPath)
        {
            _parentDDM = parentDDM;
            _libPath = libraryPath;
            _dynamicPath = dynamicPath;
            _locationsPath = locationsPath;
        }

        /// <summary>
        /// Adds the tracks and playlists to the parent DDM media collection. Only a missing
        /// Library.itdb is thrown to the caller, as in the iOS 5 parser.
        /// </summary>
        public void ParseMediaLibrary()
        {
            // Only Library.itdb is checked here; a missing Dynamic or Locations database is
            // tolerated later because ForEachRow reads it as empty.
            if (!File.Exists(_libPath))
            {
                throw new Exception("Media library doesn't exist");
            }

            // Any failure past this point is reported to BugTracker and not rethrown. The caller
            // then sees no error, but if the failure came before the AddRange calls, the
            // collection gets none of the tracks or playlists.
            try
            {
                GetItems();
                GetLocations();
                GetStats();

                // Tracks are added only after locations and stats are filled in, so each track
                // already carries its path, size, play count and rating.
                _parentDDM.MediaCollection.MediaTracks.AddRange(_libraryDict.Values);
                _parentDDM.MediaCollection.SortMediaTracks();

                // The category playlists collected by AddCategoryPlaylist come first, then the
                // container playlists are appended, and the whole list is sorted.
                _parentDDM.MediaCollection.MediaPlaylists = categoryPlaylists;
                _parentDDM.MediaCollection.MediaPlaylists.AddRange(GetPlaylists());
                _parentDDM.MediaCollection.SortMediaPlaylists();
            }
            catch (Exception e)
            {
                BugTracker.CaptureException(e);
            }
        }

        /// <summary>
        /// Runs action on each row of table; a database or table that is not there gives no rows.
        /// </summary>
        private static void ForEachRow(string dbPath, string table, Action<SQLiteDataReader> action)
        {
            // A missing file or table yields no rows. For example, without Dynamic.itdb every
            // track keeps its default play count and rating.
            if (!File.Exists(dbPath) || !ParserUtilities.SQLDatabaseContainsTable(dbPath, table))
                return;

            // The connection and reader stay open while action runs, so each callback must read
            // the current row before returning.
            using (var conn = new SQLiteConnection(ParserUtilities.SqliteConnectionString(dbPath)))
            {
                conn.Open();
                using (var cmd = new SQLiteCommand("SELECT * FROM " + table, conn))
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                        action(reader);
                }
            }
        }

        private static Dictionary<long, string> ReadNames(string dbPath, string table, string idColumn, string nameColumn)
        {
            var names = new Dictionary<long, string>();
            // If an id appears twice, the later row's name replaces the earlier one.
            ForEachRow(dbPath, table, r => names[r.SafeGetInt64(idColumn)] = r.SafeGetString(nameColumn));
            return names;
        }

        private void GetItems()
        {
            var genres = ReadNames(_libPath, "genre_map", "id", "genre");

            ForEachRow(_libPath, "item", r =>
            {
                var track = new MPMediaTrack(_parentDDM, MPDatabaseType.MediaLibrarySqlite);
                track.trackIDNum = r.SafeGetInt64("pid");
                track.name = r.SafeGetString("title");
                track.artist = r.SafeGetString("artist");
                track.album = r.SafeGetString("album");
                track.composer = r.SafeGetString("composer");
                track.genre_id = r.SafeGetInt64("genre_id");
                track.genre = r.SafeGetString("genre");
                // When the item row has no genre text, genre_map is consulted by genre_id. A miss
                // there leaves genre null, because TryGetValue clears its out value.
                if (string.IsNullOrEmpty(track.genre))
                    genres.TryGetValue(track.genre_id, out track.genre);
                track.album_pid = r.SafeGetInt64("album_pid");
                track.category_id = r.SafeGetInt64("category_id");
                track.trackNumberInAlbum = r.SafeGetInt32("track_number");
                track.totalTracksInAlbum = r.SafeGetInt32("track_count");
                track.discNumber = r.SafeGetInt32("disc_number");
                track.discCount = r.SafeGetInt32("disc_count");
                track.year = r.SafeGetUInt32("year");
                track.timeInMillis = r.SafeGetInt64("total_time_ms");
                track.startTimeInMillis = r.SafeGetInt64("start_time_ms");
                track.stopTimeInMillis = r.SafeGetInt64("stop_time_ms");
                track.BPM = r.SafeGetInt64("bpm");
                track.relativeVolume = r.SafeGetInt64("relative_volume");
                track.artwork_cache_id = r.SafeGetInt64("artwork_cache_id");
                track.mediaType = r.SafeGetInt32("media_kind");
                // media_kind is mapped with the iOS 5 parser's rule, so both parsers classify
                // tracks alike.
                track.TrackType = MPMediaLibraryParseriOS5.GetMediaTrackType(track.mediaType);
                AddCategoryPlaylist(track);
                // A repeated pid replaces the earlier track, so each pid maps to one track.
                _libraryDict[track.trackIDNum] = track;
            });
        }

        /// <summary>
        /// A file's place is its base folder (base_location) joined with its location, e.g.
        /// "iTunes_Control/Music/F01" and "ABCD.mp3"; with no known base it is the location alone.
        /// </summary>
        private void GetLocations()
        {
            var bases = ReadNames(_locationsPath, "base_location", "id", "path");
            var kinds = ReadNames(_locationsPath, "location_kind_map", "id", "kind");

            ForEachRow(_locationsPath, "location", r =>
            {
                if (!_libraryDict.TryGetValue(r.SafeGetInt64("item_pid"), out MPMediaTrack track))
                    return;

                track.fileNameOnDevice = r.SafeGetString("location");
                track.base_location_id = r.SafeGetInt64("base_location_id");
                // A base_location_id of 0 never takes a base, even if base_location holds an id 0.
                // For example, id 3 with base "iTunes_Control/Music/F01" gives
                // "iTunes_Control/Music/F01/ABCD.mp3".
                track.fileSource = bases.TryGetValue(track.base_location_id, out string basePath) && track.base_location_id != 0
                    ? basePath + "/" + track.fileNameOnDevice
                    : track.fileNameOnDevice;
                // A negative stored size is clamped to 0 before the cast to ulong, so it cannot
                // wrap to a huge value.
                track.byteSize = (ulong)Math.Max(0, r.SafeGetInt64("file_size"));
                track.location_kind_id = r.SafeGetInt64("kind_id");
                // An unknown kind_id leaves fileType null.
                kinds.TryGetValue(track.location_kind_id, out track.fileType);
            });
        }

        /// <summary>
        /// The stored rating is divided by 20, so 80 becomes 4 (as in the iOS 5 parser).
        /// </summary>
        private void GetStats()
        {
            ForEachRow(_dynamicPath, "item_stats", r =>
            {
                if (!_libraryDict.TryGetValue(r.SafeGetInt64("item_pid"), out MPMediaTrack track))
                    return;

                track.playCount = r.SafeGetUInt32("play_count_user");
                // The division is integer division, so ratings between steps round down. For
                // example, 90 gives 4 and 19 gives 0.
                track.rating = r.SafeGetUInt32("user_rating") / 20;
            });
        }

        /// <summary>
        /// Hidden containers, the master list (db_info.primary_container_pid) and the "Podcasts"
        /// container are dropped; tracks are put in container order (item_to_container.position).
        /// </summary>
        private List<MPMediaPlaylist> GetPlaylists()
        {
            var playlists = new Dictionary<long, MPMediaPlaylist>();
            ForEachRow(_libPath, "container", r =>
            {
                // Hidden containers are skipped before a playlist is made for them.
                if (r.SafeGetBool("is_hidden"))
                    return;

                var playlist = new MPMediaPlaylist(_parentDDM, MPMediaPlaylistType.User);
                playlist.containerPID = r.SafeGetInt64("pid");
                playlist.name = r.SafeGetString("name");
                playlist.isSmartPlaylist = r.SafeGetBytes("smart_criteria") != null;
                // These names are compared exactly, so a different case keeps the User type.
                if (playlist.name == "Voice Memos")
                    playlist.categoryPlaylistType = MPMediaPlaylistType.VoiceMemos;
                else if (playlist.name == "Purchased")
                    playlist.categoryPlaylistType = MPMediaPlaylistType.Purchased;

                // The "Podcasts" container is built but not stored, so later steps never see it.
                if (playlist.name != "Podcasts")
                    playlists[playlist.containerPID] = playlist;
            });

            var entries = new List<Tuple<long, long, long>>();
            // Each tuple holds the container pid, the position and the item pid.
            ForEachRow(_libPath, "item_to_container", r => entries.Add(Tuple.Create(r.SafeGetInt64("container_pid"), r.SafeGetInt64("position"), r.SafeGetInt64("item_pid"))));
            foreach (var group in entries.GroupBy(e => e.Item1))
            {
                // Entries of containers that were not stored (hidden, Podcasts or unknown) are
                // ignored.
                if (!playlists.TryGetValue(group.Key, out MPMediaPlaylist playlist))
                    continue;
                // OrderBy is stable, so items with equal positions keep their row order. For
                // example, positions 2, 0, 1 for items 7, 8, 9 give [8, 9, 7].
                playlist.trackIDs = group.OrderBy(e => e.Item2).Select(e => e.Item3).ToArray();
                playlist.numberOfTracks = playlist.trackIDs.Length;
            }

            // The container named in db_info is taken out of the result, so the returned list
            // never includes the master list.
            ForEachRow(_libPath, "db_info", r =>
            {
                long primaryPID = r.SafeGetInt64("primary_container_pid");
                if (playlists.TryGetValue(primaryPID, out MPMediaPlaylist master))
                {
                    master.isMasterList = true;
                    playlists.Remove(primaryPID);
                }
            });

            // The order here is the dictionary's, and ParseMediaLibrary sorts the playlists
            // afterwards.
            return playlists.Values.ToList();
        }
    }
}
