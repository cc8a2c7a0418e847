/*
 * Reads the device's Ringtones.plist and turns each listed ringtone file into an MPMediaTrack. The
 * plist is cached to a local file, converted from binary to XML and loaded into a dict model whose
 * keys are file names, paired by index with per-file value dicts. Each file's size is queried on
 * the device and zero-byte files are left out. There is no per-entry error handling, so any cast
 * or parse failure escapes GetRingtones and no list is returned.
 */
using iExplorer.Utilities;
using System.Collections.Generic;
using System.IO;

namespace iExplorer
{
    public sealed class MPRingtonesParser
    {
        /// <summary>
        /// Joined onto the device root display path to find the plist.
        /// </summary>
        const string RINGTONES_PLIST_PATH = "Media/iTunes_Control/iTunes/Ringtones.plist";

        IEDeviceDatabaseManager _parentDDM;

        const string KEY__ARTIST = "Artist";
        const string KEY__ALBUM = "Album";
        const string KEY__NAME = "Name";
        const string KEY__PID = "PID";
        const string KEY__GENRE = "Genre";
        const string KEY__TOTAL_TIME = "Total Time";
        const string KEY__PROTECTED_CONTENT = "Protected Content";

        public MPRingtonesParser(IEDeviceDatabaseManager parent)
        {
            _parentDDM = parent;
        }

        /// <summary>
        /// Throws when the plist cannot be found or cached locally; otherwise returns one track per
        /// non-empty ringtone file, possibly none.
        /// </summary>
        public List<MPMediaTrack> GetRingtones()
        {
            List<MPMediaTrack> ringtoneList = new List<MPMediaTrack>();

            //Get the ringtones plist        
            FileSystemItem fsiRingtonesMaster = FileSystemItem.FileSystemItemWithDisplayPath(_parentDDM.DeviceRootFSI.DisplayPath.UriCombine(RINGTONES_PLIST_PATH));
            // CacheFile is waited on so CachedFilePath is filled before it is read; a null item
            // skips both and leads to the throw below.
            fsiRingtonesMaster?.CacheFile().Wait();

            string localPlistPath = fsiRingtonesMaster?.CachedFilePath;

            if (localPlistPath == null || !localPlistPath.FileOrDirectoryExists())
            {
                throw new System.Exception("Ringtones database not found");
            }

            byte[] output;
            // Converts the local binary plist into XML bytes that xdict.open can read.
            BinaryPlist.bplist2xml(localPlistPath, out output, false);
            var model = xdict.open(new StreamReader(new MemoryStream(output)));

            //model contains root dict with 1 file
            if (model != null)
            {
                foreach (var item in model.toDictionary())
                {
                    // Each root value is cast straight to dict, so a value of another type throws
                    // InvalidCastException.
                    dict dictRing = (dict)item.Value;

                    //root dict contains 1 array of songs
                    if (dictRing.key != null)
                    {
                        //array contains each file.  the key for the file is actually the name of the FILE on the FILESYSTEM
                        for (int i = 0; i <= dictRing.key.Length - 1; i++)
                        {
                            MPMediaTrack newTone = new MPMediaTrack(_parentDDM, MPDatabaseType.RingtonesPlist);
                            // key[i] names the file and Items[i] holds its metadata, so the two
                            // arrays are read as aligned by index.
                            string file = dictRing.key[i];

                            newTone.fileSource = "iTunes_Control/Ringtones/" + file;
                            // The size is fetched from the device for every listed file before the
                            // zero check, one service call per entry.
                            newTone.byteSize = _parentDDM.DeviceRootFSI.Device.ServiceAFC.GetDeviceFile(newTone.fileSource).FileSize;

                            //Only include files that aren't 0 bytes in size
                            if (newTone.byteSize != 0)
                            {
                                //Each file contains another dict of key/value pair data which is mostly worthless.
                                dict dictVals = (dict)dictRing.Items[i];

                                newTone.artist = ParserUtilities.ValueForKeyInDict(KEY__ARTIST, dictVals);
                                newTone.album = ParserUtilities.ValueForKeyInDict(KEY__ALBUM, dictVals);
                                newTone.fileType = "Ringtone";
                                // PID is parsed as unsigned and its bits read back as signed, so
                                // values above Int64.MaxValue become negative; a missing or
                                // non-numeric PID throws.
                                newTone.trackIDNum = System.BitConverter.ToInt64(System.BitConverter.GetBytes(System.UInt64.Parse(ParserUtilities.ValueForKeyInDict(KEY__PID, dictVals))), 0);
                                // Any non-empty Protected Content value marks the tone protected;
                                // the value itself is not examined.
                                newTone.isProtected = !string.IsNullOrEmpty(ParserUtilities.ValueForKeyInDict(KEY__PROTECTED_CONTENT, dictVals));
                                // Total Time goes into timeInMillis; a null string converts to 0,
                                // while non-numeric text throws.
                                newTone.timeInMillis = System.Convert.ToInt64(ParserUtilities.ValueForKeyInDict(KEY__TOTAL_TIME, dictVals));
                                newTone.name = ParserUtilities.ValueForKeyInDict(KEY__NAME, dictVals);
                                newTone.genre = ParserUtilities.ValueForKeyInDict(KEY__GENRE, dictVals);
                                newTone.fileNameOnDevice = file;
                                newTone.TrackType = MPMediaTrackType.Ringtone;
                                ringtoneList.Add(newTone);
                            }
                        }
                    }
                }
            }
            return ringtoneList;
        }
    }
}
