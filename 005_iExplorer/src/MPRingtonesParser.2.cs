using System;
using System.IO;
using System.Collections.Generic;
using System.Text;
using iExplorer.Utilities;
using IDeviceLibrary;
using TorriVo;
using Selmelin;

namespace iExplorer
{
    /// <summary>
    /// Reads Ringtones.plist and returns one Ringtone track per listed file that currently exists
    /// on the device with a non-zero size. A missing plist gives an empty list.
    /// </summary>
    internal sealed class MPRingtonesParser
    {
        // Local path always begins with Media - as this is the path where the ringtones.plist lives
        private const string RINGTONES_PLIST_PATH = @"Media/iTunes_Control/iTunes/Ringtones.plist";

        // Dictionary Keys
        private const string KEY__ARTIST = "Artist";
        private const string KEY__ALBUM = "Album";
        private const string KEY__NAME = "Name";
        private const string KEY__PID = "PID";
        private const string KEY__GENRE = "Genre";
        private const string KEY__TOTAL_TIME = "Total Time";
        private const string KEY__PROTECTED_CONTENT = "Protected Content";

        // The parent database manager
        private IEDeviceDatabaseManager _parentDDM;
        internal MPRingtonesParser(IEDeviceDatabaseManager parent)
        {
            _parentDDM = parent;
        }

        internal List<MPMediaTrack> GetRingtones()
        {
            List<MPMediaTrack> ringtones = new List<MPMediaTrack>();
            Dictionary<string, object> plistDictionary = null;

            // The "Ringtones.plist" only exists in very few instances (or on jailbroken devices), but its entries
            // correspond EXACTLY to the files in files in Media/iTunes_Control/Ringtones.  This must be somewhere
            // in the code of iTunes, and possibly other carrier-enabled activities.  iExplorer will read this file
            // if it exists, and populate our Audio folder and respective sub folders accordingly.  It is also
            // alias-key compliant, meaning it will support Podcasts/Audiobooks/Music etc if any or all exist in this file.

            string ringtonesFilePath = MPUtilities.CombineDevicePath(_parentDDM.DeviceRootFSI.DisplayPath, RINGTONES_PLIST_PATH);
            IEFileSystemItem fsItem = IEFileSystemItem.GetFileSystemItemWithDisplayPath(ringtonesFilePath);
            // Starting with an empty string means File.Exists returns false when the item is
            // missing, so there is no separate null check.
            string cachedFilePath = "";
            if (fsItem != null)
            {
                cachedFilePath = fsItem.CachedFilePath;
            }
            if (File.Exists(cachedFilePath))
            {
                // Step 1.  Convert the .plist from binary to XML for easier reading.

                byte[] xmlServerPropResult = null;
                BinaryPlist.bplist2xml(cachedFilePath, out xmlServerPropResult, false);

                // Step 2.  Use the converted .plist to make a dictionary of all the elements in the document

                StreamReader strReader = new StreamReader(new MemoryStream(xmlServerPropResult));
                xdict pRoot = xdict.open(strReader);

                if (pRoot != null)
                {
                    // This will return all the keys and values in a dictionary
                    plistDictionary = pRoot.toDictionary() as Dictionary<string, object>;

                    // Step 3.  Create track objects out of the dictionaries to add to our track list

                    foreach (KeyValuePair<string, object> kvp in plistDictionary)
                    {
                        // Entries that are not dict make actualDict null, and the key access below
                        // then throws. Nothing in this method catches that exception.
                        dict actualDict = kvp.Value as dict;

                        if (actualDict.key != null)
                        {
                            // key[i] and Items[i] are treated as parallel arrays: the file name at
                            // i describes the dictionary at the same index.
                            for (int i = 0; i <= actualDict.key.Length - 1; i++)
                            {
                                // Get a track object and add it to our library

                                MPMediaTrack track = new MPMediaTrack(_parentDDM, MPDatabaseType.RingtonesPlist);
                                String fileName = actualDict.key[i];
                                track.fileSource = "iTunes_Control/Ringtones/" + fileName;

                                // 8/14/2012, Retrieve the proper file size from the device!
                                track.byteSize = _parentDDM.DeviceRootFSI.Device.FileSize(track.fileSource, "com.apple.afc");

                                // If the actual file size is 0, don't bother listing it in the Ringtones aggregate group, because a 0 byte
                                // Ringtone it means it doesn't exist any more, which could be a result of the equipment being attempted to
                                // dock with a new iTunes library.

                                if (track.byteSize != 0)
                                {
                                    dict theDict = (dict)actualDict.Items[i];

                                    track.artist = ParserUtilities.ValueForKeyInDict(KEY__ARTIST, theDict);
                                    track.album = ParserUtilities.ValueForKeyInDict(KEY__ALBUM, theDict);
                                    track.fileType = "Ringtone";
                                    // Same unsigned-to-signed bit reinterpretation as in the
                                    // purchases parser. A missing or non-numeric PID throws out of
                                    // this method.
                                    track.trackIDNum = BitConverter.ToInt64(BitConverter.GetBytes(UInt64.Parse(ParserUtilities.ValueForKeyInDict(KEY__PID, theDict))), 0);
                                    // Protection is set only by whether the key has a non-empty
                                    // value. Its actual content is not checked.
                                    track.isProtected = (!String.IsNullOrEmpty(ParserUtilities.ValueForKeyInDict(KEY__PROTECTED_CONTENT, theDict))) ? true : false;
                                    track.timeInMillis = Convert.ToInt64(ParserUtilities.ValueForKeyInDict(KEY__TOTAL_TIME, theDict));
                                    track.name = ParserUtilities.ValueForKeyInDict(KEY__NAME, theDict);
                                    track.genre = ParserUtilities.ValueForKeyInDict(KEY__GENRE, theDict);
                                    track.fileNameOnDevice = fileName;
                                    track.TrackType = MPMediaTrackType.Ringtone;

                                    ringtones.Add(track);
                                }
                            }
                        }
                    }
                }
            }

            return ringtones;
        }
    }
}
