using System;
using System.IO;
using System.Data.SQLite;
using System.Data.Common;
using System.Collections.Generic;
using System.Security.Cryptography;

using iExplorer.Utilities;
using TorriVo;

namespace iExplorer
{
    internal sealed class MPVoiceMemoParser
    {
        private const string TABLE__ZRECORDING = "ZRECORDING";

        // VoiceMemo values:
        private const string COL__ZDATE             = "ZDATE";              // TIMESTAMP
        private const string COL__ZDURATION         = "ZDURATION";          // FLOAT
        private const string COL__ZPATH             = "ZPATH";              // VARCHAR
        private const string COL__ZLABELPRESET      = "ZLABELPRESET";       // INTEGER
        private const string COL__ZCUSTOMLABEL      = "ZCUSTOMLABEL";       // VARCHAR
        private IEDeviceDatabaseManager _parentDDM  = null;

        internal MPVoiceMemoParser(IEDeviceDatabaseManager parent)
        {
            _parentDDM = parent;
        }

        /*************************************************************************
         * GetVoiceMemos  -  parses Recordings.db to get a list of file paths,
         *                   and any associated meta data.  
         *************************************************************************/
        internal List<MPMediaTrack> GetVoiceMemos()
        {
            /*
             * The lesson here is to always make a copy of the voice memo DB
             * before trying to parse it.  Apparently, FileStream (and others
             * in the stack) expect something akin to $PWD when accessing the
             * file.  Only specifying the file name will not work.  After making
             * a copy of the file, it can be opened and parsed correctly.
             */


            // Create the list of voice memos
            List<MPMediaTrack> mFiles = new List<MPMediaTrack>();
            // Manifest entries go in first so the database pass below can find them by fileSource
            // and fill in their missing fields instead of adding duplicates.
            GetManifestDB(mFiles);

            string deviceFPath = MPUtilities.CombineDevicePath(_parentDDM.DeviceRootFSI.DisplayPath, "Media/Recordings/Recordings.db");

            IEFileSystemItem memoFSI = IEFileSystemItem.GetFileSystemItemWithDisplayPath(deviceFPath);
            // Null when the database is not in the device tree; the File.Exists check further down
            // then skips the SQL pass.
            string RecordingDBFilePath = memoFSI != null ? memoFSI.CachedFilePath : null;

            // get recording db shm and wal files and move them into place
            string shmFilePath = "Recordings.db-shm";
            string walFilePath = "Recordings.db-wal";
            IEFileSystemItem shm = memoFSI != null ? memoFSI.ParentNode.GetChildWithPath(shmFilePath) : null;
            IEFileSystemItem wal = memoFSI != null ? memoFSI.ParentNode.GetChildWithPath(walFilePath) : null;
            // The -shm and -wal files are moved only when both exist, so they sit next to the
            // cached database under the names SQLite looks for. An existing file at the target is
            // never overwritten.
            if (shm != null && wal != null)
            {
                string shmSrcPath = shm.CachedFilePath;
                string walSrcPath = wal.CachedFilePath;
                //locations in the temp for these db support files
                if (File.Exists(shmSrcPath) && !File.Exists(RecordingDBFilePath + "-shm"))
                {
                    File.Move(shmSrcPath, RecordingDBFilePath + "-shm");
                }
                if (File.Exists(walSrcPath) && !File.Exists(RecordingDBFilePath + "-wal"))
                {
                    File.Move(walSrcPath, RecordingDBFilePath + "-wal");
                }
                //end support file copy
            }


            //recordingDBFile --- the domain of the recording db is: MediaDomain
            //using a cached copy of the file


            
            string dbPath = "";
            if (memoFSI != null) dbPath = memoFSI.CachedFilePath;

            
            // Only continue if the file exists
            if(File.Exists(dbPath))
            {
                // PASS 1: only look at voice memos and create items
                SQLiteConnection conn = null;
                SQLiteCommand cmd     = null;
                // Returns null when the connection or query fails; conn and cmd are still handed
                // to SQLDisposeClose afterwards.
                SQLiteDataReader r = ParserUtilities.SQLConnectCommandExecute(dbPath, TABLE__ZRECORDING, ref conn, ref cmd);

                if (r != null)
                {   
                    while (r.Read())
                    {
                        MPMediaTrack song = null;

                        // Retrieve the file source path for this song entry
                        string fileSource = ParserUtilities.ConvertSQLToString(r[COL__ZPATH]).Replace("/var/mobile", "");
                        // Device paths look like "/var/mobile/Media/Recordings/x.m4a". After the
                        // two trims this becomes "/Recordings/x.m4a", which is the same form
                        // GetManifestDB uses, so the two lists can be matched.
                        if (fileSource != null)
                        {
                            // Only a leading "/Media" is cut. Six is the length of "/Media".
                            if (fileSource.IndexOf("/Media") == 0) fileSource = fileSource.Substring(6);    // Cut off "/Media"

                            // Search to see if a matching entry has already been added
                            // (from the manifest); this way we can update existing entries.
                            foreach (MPMediaTrack curFile in mFiles)
                            {
                                if (curFile.fileSource == fileSource)
                                {
                                    song = curFile;
                                    break;
                                }
                            }

                            // If one does not exist, create it and add it to the
                            // available tracks list; also set its media type.
                            if(song == null)
                            {
                                song = new MPMediaTrack(_parentDDM, MPDatabaseType.VoiceMemoDB);
                                mFiles.Add(song);
                            }


                            //We only want to update here if the date was not already set
                            if(song.dateLastModified == DateTime.MinValue)
                            {
                                // This value is in seconds from 01/01/2001
                                Double dateLastModifiedSeconds = ParserUtilities.PolishRawSQLDouble(r[COL__ZDATE]);
                                // Zero or negative means no usable date, so dateLastModified stays
                                // at DateTime.MinValue.
                                if (dateLastModifiedSeconds > 0.0)
                                {
                                    try
                                    {
                                        song.dateLastModified = ParserUtilities.PolishSQLDate(dateLastModifiedSeconds.ToString());
                                        song.dateAdded = song.dateLastModified;
                                    }
                                    catch (Exception theException)
                                    {
                                        // since this will probably still work, log it to debug
                                        LogViewer.LogEvent(MPLogLevel.NORMAL, theException.ToString());
                                    }
                                }
                            }

                            //get the duration in milliseconds
                            song.duration = 1000.0 * ParserUtilities.PolishRawSQLDouble(r[COL__ZDURATION]);


                            //We still want to set the song.fileSource to the primary path
                            //value found in the database
                            //if it doesn't already exist
                            if (string.IsNullOrEmpty(song.fileSource))
                            {
                                song.fileSource = fileSource;
                            }

                            //voice memo specifics
                            song.voiceMemoType = (MPVoiceMemoType)(int)ParserUtilities.PolishRawSQLUInt(r[COL__ZLABELPRESET]);
                            song.voiceMemoCustomLabel = ParserUtilities.ConvertSQLToString(r[COL__ZCUSTOMLABEL]);

                            // Set the name if there is one and if the entry is still blank
                            if (string.IsNullOrEmpty(song.name))
                            {
                                // With no label, a record that had no ZDATE is named after
                                // DateTime.MinValue.
                                if (song.voiceMemoType == MPVoiceMemoType.None)
                                {
                                    song.name = song.dateLastModified.ToString();
                                }
                                else if (song.voiceMemoType == MPVoiceMemoType.Custom && song.voiceMemoCustomLabel.Length > 0)
                                {
                                    song.name = song.voiceMemoCustomLabel;
                                }
                                else
                                {
                                    // For example: "Interview on 10/10/2012 6:00:33 PM", in the
                                    // current culture's date format.
                                    song.name = song.voiceMemoType.ToString() + " on " + song.dateLastModified.ToString();
                                }
                            }

                            // Set the album
                            if (string.IsNullOrEmpty(song.album))
                            {
                                song.album = "Voice Memos";
                            }

                            // Set the artist
                            if (string.IsNullOrEmpty(song.artist))
                            {
                                song.artist = _parentDDM.DeviceRootFSI.Device.deviceName;
                            }

                            // Set the file type
                            if (string.IsNullOrEmpty(song.fileType)) song.fileType = "Voice Memo";

                            // Always set the media type
                            song.TrackType = MPMediaTrackType.VoiceMemo;

                            //This isn't exactly true, but the most sensible single categorization of a voice memos
                            //that I can find
                            song.genre = song.voiceMemoType.ToString();

                            // Get the filesize up front - it's always good to have the
                            // file size upon transfer as it can be used for progress details.
                            if (string.IsNullOrEmpty(song.fileSource) == false)
                            {
                                // The size is read here so it is known before any transfer starts.
                                song.byteSize = _parentDDM.DeviceRootFSI.Device.FileSize(song.fileSource, "com.apple.afc");
                            }
                        }   // end fileSource != null
                    }   // end while(r.Read())
                }   // end sqlite != null

                ParserUtilities.SQLDisposeClose(conn, cmd);
            }
            
            
            // Once the voice memos have been gotten, run through the list and
            // remove any that are not still on the device.
            for(int fi = 0; fi < mFiles.Count; fi++)
            {
                MPMediaTrack cFile = mFiles[fi];
                
                if (_parentDDM.DeviceRootFSI.Device.Exists(cFile.fileSource, "com.apple.afc") == false)
                {
                    mFiles.RemoveAt(fi);    // this item has been deleted; destroy it
                    fi--;
                }
            }
            
            return mFiles;
        }

        /// <summary>
        /// Adds one track per top-level key of AssetManifest.plist. Any parse failure is swallowed,
        /// and the list keeps whatever was added before it.
        /// </summary>
        private void GetManifestDB(List<MPMediaTrack> memos)
        {
            //this collection is all about getting the filenames and names from the plist file located
            //on the device.
           IEFileSystemItem memoPlistFSI = _parentDDM.DeviceRootFSI.FSIMedia.FindGrandchildWithPath("/Recordings/AssetManifest.plist");
           string memoPlistCachedPath = memoPlistFSI != null ? memoPlistFSI.CachedFilePath : null;
           if (memoPlistCachedPath == null) return;

           try
           {
               BinaryPlist plist = new BinaryPlist();
               string xmlString = null;
               // The file may be a binary plist or XML; if loading it as binary fails, it is read
               // as XML text.
               if (plist.Load(memoPlistCachedPath))
               {
                   xmlString = plist.GetXMLString();
               }
               else
               {
                   xmlString = File.ReadAllText(memoPlistCachedPath);
               }
               StringReader stringReader = new StringReader(xmlString);

               // xdict, svc, dict, array, etc.
               xdict dict = xdict.open(stringReader);
               if (dict != null)
               {
                   //pull apart the dictionary
                   Dictionary<string, object> nodes = dict.toDictionary();
                   foreach (KeyValuePair<string, object> memoRoot in nodes)
                   {
                       //memo system name goes here
                       string rootKey = memoRoot.Key;
                       MPMediaTrack memo = new MPMediaTrack(_parentDDM, MPDatabaseType.VoiceMemoDB);
                       

                       // The key is the file name. Its date, if it parses, becomes both the sort
                       // date and part of the display name.
                       DateTime? manifestDate = this.GetDateFromManifestFileName(rootKey);
                       if (manifestDate.HasValue)
                       {
                           memo.dateLastModified = manifestDate.Value;
                       }


                       memo.fileSource = "/Recordings/" + rootKey;
                       memo.album = "Voice Memos";
                       memo.artist = _parentDDM.DeviceRootFSI.Device.deviceName;
                       memo.voiceMemoType = MPVoiceMemoType.None;
                       memo.TrackType = MPMediaTrackType.VoiceMemo;
                       memo.fileType = "Voice Memo";

                       //the value is a dict
                       //we can cast it to a dict and use the key arr with the object arr
                       //to isolate what we want.
                       dict dictTree = (dict)memoRoot.Value;
                       string[] keyArr = dictTree.key;
                       object[] valueArr = dictTree.Items;

                       for (int i = 0; i < keyArr.Length; i++)
                       {
                           //if this key is the name. we want to pay attention
                           string thisKeyValue = keyArr[i];
                           if (thisKeyValue == "name")
                           {
                               //the array of objects is represented sequentially per the key arr, uses same index
                               // so we can cast the object to a string, because the key is the name.
                               string nameString = (string)valueArr[i];

                               if (manifestDate.HasValue)
                               {
                                   // For example: "Memo - 10/10/2012 6:00 PM".
                                   memo.name = string.Format("{0} - {1} {2}", nameString, memo.dateLastModified.ToShortDateString(), memo.dateLastModified.ToShortTimeString());
                               }
                               else
                               {
                                   memo.name = nameString;
                               }
                               break;
                           }
                       }
                       memos.Add(memo);
                   }
               }
           }
           catch(Exception)
           {
               
           }
            
           return;
        }

        /// <summary>
        /// Parses "yyyyMMdd-HHmmss" from a name such as "20121010-180033.m4a" into 2012-10-10
        /// 18:00:33. Returns null if the name is too short, a field is not numeric, or the date is
        /// out of range. Character 8, the separator, is never checked.
        /// </summary>
        private DateTime? GetDateFromManifestFileName(string fileName)
        {
            //the expected format of this filename is: "20121010-180033.m4a"
            //prune everything after the last dot
            int dotIndex = fileName.LastIndexOf('.');
            if (dotIndex >= 0)
            {
                fileName = fileName.Substring(0, dotIndex);
            }

            // "yyyyMMdd-HHmmss" is 15 characters, so a shorter stem cannot hold every field.
            if (fileName.Length < 15)
            {
                //there's not enough characters in the file
                return null;
            }

            try
            {
                int year = int.Parse(fileName.Substring(0,4));
                int month = int.Parse(fileName.Substring(4, 2));
                int day = int.Parse(fileName.Substring(6, 2));

                int hour = int.Parse(fileName.Substring(9, 2));
                int minute = int.Parse(fileName.Substring(11, 2));
                int second = int.Parse(fileName.Substring(13, 2));
                return new DateTime(year, month, day, hour, minute, second);
            }
            catch (Exception)
            {
                return null;
            }
        }


    }
}
