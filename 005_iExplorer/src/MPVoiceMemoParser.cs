/*
 * Collects voice memo recordings from two sources: the AssetManifest.plist read by
 * GetAssetManifestPlist and the Recordings.db SQLite database read by GetRecordingsDB.
 * GetVoiceMemos takes the manifest entries first, adds the database entries whose fileSource is
 * not already present, and then numbers every track with a negative id. Both readers cache the
 * device files locally before reading them. The database reader also brings over the -shm and -wal
 * companion files and drops rows whose recording no longer exists on the device.
 */
using iExplorer.Utilities;
using System.Collections.Generic;
using System;
using System.Data.SQLite;
using System.IO;
using System.Linq;

namespace iExplorer
{
    public sealed class MPVoiceMemoParser
    {
        /// <summary>
        /// Gives access to the device root item, the device name and the AFC service.
        /// </summary>
        IEDeviceDatabaseManager _parentDDM;

        public MPVoiceMemoParser(IEDeviceDatabaseManager parent)
        {
            _parentDDM = parent;
        }

        /// <summary>
        /// Manifest results are added first, so when both sources list the same path, the
        /// manifest's track is the one kept.
        /// </summary>
        public List<MPMediaTrack> GetVoiceMemos()
        {
            List<MPMediaTrack> rtn = new List<MPMediaTrack>();

            //iOS 7 and below uses an AssetManifest.plist file.
            var manifestTracks = GetAssetManifestPlist();
            if (manifestTracks != null)
            {
                rtn.AddRange(manifestTracks);
            }

            //iOS 8 and above use a database.
            var databaseTracks = GetRecordingsDB();
            if (databaseTracks != null)
            {
                // Matching is by exact fileSource string; both readers produce paths like
                // "/Recordings/a.m4a", so a memo listed in both sources appears once. The check
                // runs against rtn again for each candidate.
                rtn.AddRange(databaseTracks.Where(a => !rtn.Select(b => b.fileSource).Contains(a.fileSource)));
            }

            //Give all the voiceMemo tracks a fake id since the device doesn't really have one.  

            int id = 0;
            // Prefix decrement gives -1, -2, -3 and so on, in list order.
            rtn.ForEach(t => t.trackIDNum = --id);

            return rtn;
        }

        /// <summary>
        /// Returns an empty list when the database is absent; otherwise one track per ZRECORDING
        /// row with a non-null ZPATH whose file still exists on the device.
        /// </summary>
        List<MPMediaTrack> GetRecordingsDB()
        {
            List<MPMediaTrack> voiceMemoList = new List<MPMediaTrack>();

            string pathRec = _parentDDM.DeviceRootFSI.DisplayPath.UriCombine("Media", "Recordings", "Recordings.db");

            FileSystemItem fsiRecordingsDB = FileSystemItem.FileSystemItemWithDisplayPath(pathRec);
            // A device without the database (iOS 7 and below) has only the manifest's memos.
            if (fsiRecordingsDB == null) return voiceMemoList;
            fsiRecordingsDB?.CacheFile().Wait();

            string localFilePath = fsiRecordingsDB?.CachedFilePath;

            //SHM and WAL files (Shared Memory and Write Ahead Log)
            var recFsiSHM = FileSystemItem.FileSystemItemWithDisplayPath($"{pathRec}-shm");
            var recFsiWAL = FileSystemItem.FileSystemItemWithDisplayPath($"{pathRec}-wal");

            // The companions are moved only when both exist on the device, and each move is
            // skipped if a file with the target name already sits beside the local database.
            if (recFsiSHM != null && recFsiWAL != null)
            {
                recFsiSHM.CacheFile().Wait();
                recFsiWAL.CacheFile().Wait();

                string recLocalFileSHM = recFsiSHM.CachedFilePath;
                string recLocalFileWAL = recFsiWAL.CachedFilePath;

                if (File.Exists(recLocalFileSHM) && !File.Exists($"{localFilePath}-shm"))
                    File.Move(recLocalFileSHM, $"{localFilePath}-shm");

                if (File.Exists(recLocalFileWAL) && !File.Exists($"{localFilePath}-wal"))
                    File.Move(recLocalFileWAL, $"{localFilePath}-wal");
            }

            string recordingsDBPath = fsiRecordingsDB?.CachedFilePath ?? "";

            // A database on the device that couldn't be copied here throws, and the exception
            // passes out of GetVoiceMemos, so the manifest results are lost too.
            if (!File.Exists(recordingsDBPath))
                throw new System.Exception("Error loading voice memo database - local path = " + recordingsDBPath);

            SQLiteConnection c;
            // The connection string is built by SQLiteHelper from the cached path; the connection
            // is opened here, and the using below disposes it.
            c = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(recordingsDBPath));
            c.Open();

            using (c)
            using (var cmd2 = new SQLiteCommand("SELECT * FROM ZRECORDING", c))
            {
                using (var reader = cmd2.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Rows with a null ZPATH are skipped entirely.
                        string voiceMemoPath = reader.SafeGetString("ZPATH")?.Replace("/var/mobile", "");

                        if (voiceMemoPath != null)
                        {
                            // After both prefixes are stripped,
                            // "/var/mobile/Media/Recordings/a.m4a" becomes "/Recordings/a.m4a",
                            // the same form the manifest reader builds.
                            if (voiceMemoPath.StartsWith("/Media"))
                            {
                                voiceMemoPath = voiceMemoPath.Substring(6);
                            }

                            var newRecordingFile = new MPMediaTrack(_parentDDM, MPDatabaseType.VoiceMemoDB);

                            // The track is added before its fields are filled; the list holds the
                            // same object, so the assignments below still show up.
                            voiceMemoList.Add(newRecordingFile);

                            newRecordingFile.dateLastModified = reader.SafeGetDate("ZDATE");
                            newRecordingFile.dateAdded = newRecordingFile.dateLastModified;
                            // Multiplied by 1000, so a ZDURATION of 2.5 is stored as 2500.0.
                            newRecordingFile.duration = 1000.0D * reader.SafeGetDouble("ZDURATION");
                            newRecordingFile.fileSource = voiceMemoPath;
                            newRecordingFile.voiceMemoType = (MPVoiceMemoType)reader.SafeGetUInt32("ZLABELPRESET");
                            newRecordingFile.voiceMemoCustomLabel = reader.SafeGetString("ZCUSTOMLABEL");

                            // Empty when ZDATE is null, so the name then carries no date suffix.
                            string recordingDate = newRecordingFile.dateLastModified.HasValue ? " (" + newRecordingFile.dateLastModified.Value.ToShortDateString() + ")" : "";

                            // Note gives "Voice Memo (date)", Custom with a label gives the label
                            // plus the date, and every other case, including Custom with an empty
                            // label, gives the enum name plus the date.
                            if (newRecordingFile.voiceMemoType == MPVoiceMemoType.Note)
                            {
                                newRecordingFile.name = "Voice Memo" + recordingDate;
                            }
                            else if (newRecordingFile.voiceMemoType == MPVoiceMemoType.Custom && !String.IsNullOrEmpty(newRecordingFile.voiceMemoCustomLabel))
                            {
                                newRecordingFile.name = newRecordingFile.voiceMemoCustomLabel + recordingDate;
                            }
                            else
                            {
                                newRecordingFile.name = newRecordingFile.voiceMemoType + recordingDate;
                            }

                            newRecordingFile.album = "Voice Memos";
                            newRecordingFile.artist = _parentDDM.DeviceRootFSI.Device.deviceName;
                            newRecordingFile.fileType = "Voice Memo";
                            newRecordingFile.TrackType = MPMediaTrackType.VoiceMemo;
                            newRecordingFile.genre = newRecordingFile.voiceMemoType.ToString();
                            if (!String.IsNullOrEmpty(newRecordingFile.fileSource))
                            {
                                // The size lookup is skipped for an empty path, leaving byteSize
                                // at its default.
                                newRecordingFile.byteSize = _parentDDM.DeviceRootFSI.Device.ServiceAFC.GetDeviceFile(newRecordingFile.fileSource).FileSize;
                            }
                        }
                    }
                }
            }

            // foundFiles collects memos whose file does not exist on the device; they are removed
            // after the loop because a List cannot be changed while foreach enumerates it.
            List<MPMediaTrack> foundFiles = new List<MPMediaTrack>();
            foreach (MPMediaTrack voiceMemo in voiceMemoList)
            {
                if (!_parentDDM.DeviceRootFSI.Device.ServiceAFC.GetDeviceFile(voiceMemo.fileSource).Exists())
                {
                    foundFiles.Add(voiceMemo);
                }
            }
            foundFiles.ForEach(m => voiceMemoList.Remove(m));

            return voiceMemoList;
        }

        /// <summary>
        /// Returns null, not an empty list, when the manifest is missing or its root is not a
        /// dictionary; GetVoiceMemos treats null as no tracks.
        /// </summary>
        private List<MPMediaTrack> GetAssetManifestPlist()
        {

            //We're not reading the file directly off the device because this format uses a binary plist.
            //So get a local copy and read it.

            FileSystemItem fsiManifest = _parentDDM.DeviceRootFSI.FSIMedia.FindGrandchildWithPath("/Recordings/AssetManifest.plist");
            // The cache is awaited so that CachedFilePath points to a complete local copy.
            fsiManifest?.CacheFile().Wait();

            string manifestFilePath = fsiManifest?.CachedFilePath;

            if (manifestFilePath == null || !manifestFilePath.FileOrDirectoryExists())
                return null;

            var dict = PlistCS.Plist.readPlist(manifestFilePath) as Dictionary<string, object>;

            if (dict == null)
                return null;

            var voiceMemoList = new List<MPMediaTrack>();

            foreach (KeyValuePair<string, object> kvp in dict)
            {
                // Each root key is the recording's file name, used both for its path and for its
                // date.
                string fileName = kvp.Key;

                var track = new MPMediaTrack(_parentDDM, MPDatabaseType.VoiceMemoDB)
                {
                    dateLastModified = GetDateFromManifestFileName(fileName),
                    fileSource = "/Recordings/" + fileName,
                    album = "Voice Memos",
                    artist = _parentDDM.DeviceRootFSI.Device.deviceName,
                    TrackType = MPMediaTrackType.VoiceMemo,
                    fileType = "Voice Memo"
                };

                var manifestRow = kvp.Value as Dictionary<string, object>;
                // A missing or non-dictionary row leaves name null, which gives a track name of
                // just " (date)", or null when there is no date.
                string name = manifestRow?.ValueOrDefault("name") as string;

                track.name = track.dateLastModified.HasValue
                    ? name + " (" + track.dateLastModified?.ToShortDateString() + ")"
                    : name;

                voiceMemoList.Add(track);
            }

            return voiceMemoList;
        }

        /// <summary>
        /// Parses a date from the first 15 characters of the name once the last extension is
        /// dropped: yyyyMMdd, one skipped character, then HHmmss. For the sample, "20130725
        /// 120441-55527854.acr43" remains and yields 2013-07-25 12:04:41. Non-digits or
        /// out-of-range values in those positions give null.
        /// </summary>
        private DateTime? GetDateFromManifestFileName(string fileName)
        {
            //"20130725 120441-55527854.acr43.m4a"
            int indexOfPeriod = fileName.LastIndexOf('.');
            if (indexOfPeriod >= 0)
            {
                fileName = fileName.Substring(0, indexOfPeriod);
            }

            // Names shorter than 15 characters return null here, before any Substring call could
            // throw.
            if (fileName.Length < 15)
            {
                return null;
            }

            try
            {
                int y = Int32.Parse(fileName.Substring(0, 4));
                int m = Int32.Parse(fileName.Substring(4, 2));
                int d = Int32.Parse(fileName.Substring(6, 2));
                int h = Int32.Parse(fileName.Substring(9, 2));
                int n = Int32.Parse(fileName.Substring(11, 2));
                int s = Int32.Parse(fileName.Substring(13, 2));

                return new DateTime(y, m, d, h, n, s);
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
