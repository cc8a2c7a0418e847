/*
 * Turns an iTunes library XML plist into nested dictionaries, lists and strings, pulls track
 * records out of it, and matches a device's tracks to files on the computer.
 * ReadKeyAsDictionaryEntry walks the XML tree recursively and is shared by LoadiTunesLibrary,
 * which reads a file, and ConvertPlistStringToDictionaryOrArray, which reads bytes.
 * GetAlliTunesTracks copies selected fields of each entry under Tracks into MPiTunesTrack objects,
 * and two helpers add audio files found under the Ringtones and Voice Memos folders next to the
 * XML file. MatchDeviceTracksToiTunesTracks chains these steps, then sets fields on each device
 * track that has a counterpart.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Web;
using System.Diagnostics;
using System.Xml;
using TorriVo;
using iExplorer.Utilities;

namespace iExplorer
{
    class MPiTunesLibrary
    {
        
        /// <summary>
        /// Maps plist elements to objects: scalar types become their inner text, dict becomes a
        /// string-keyed Dictionary, array becomes an ArrayList, true and false become the element
        /// name, and any other element becomes null.
        /// </summary>
        private static object ReadKeyAsDictionaryEntry(XmlNode currentElement)
        {
            switch (currentElement.Name)
            {
                case "plist":
                    return ReadKeyAsDictionaryEntry(currentElement.FirstChild);

                // Types that read as strings
                case ("integer"):
                case ("real"):
                case ("data"):
                case ("date"):
                    // Numbers, base64 data and dates are all returned as unparsed text, which is
                    // why callers cast values such as Track ID to String.
                    return currentElement.InnerText;

                case ("key"):
                    return currentElement.InnerText;

                case ("string"):
                    return currentElement.InnerText;

                case ("dict"):
                    // dictionary
                    Dictionary<String, Object> someDict = new Dictionary<String, Object>();
                    int idx = 0;
                    // Children are read in key/value pairs at idx and idx+1; with 4 children the
                    // pairs are 0-1 and 2-3, and with 5 the loop stops at idx 4 because 4 > 3,
                    // leaving the last child unread.
                    while (idx <= currentElement.ChildNodes.Count - 2)
                    {
                        // The key child is cast to String, so a pair whose first element reads as
                        // a dictionary or list throws InvalidCastException.
                        String k = (String)ReadKeyAsDictionaryEntry(currentElement.ChildNodes[idx]);
                        Object v = ReadKeyAsDictionaryEntry(currentElement.ChildNodes[idx + 1]);
                        // Dictionary.Add throws ArgumentException on a repeated key, so a dict
                        // with a duplicate key fails the whole read.
                        someDict.Add(k, v);
                        idx += 2;
                    }
                    return someDict;

                case ("array"):
                    // array
                    ArrayList someArray = new ArrayList();
                    int idx2 = 0;
                    while (idx2 <= currentElement.ChildNodes.Count - 1)
                    {
                        someArray.Add(ReadKeyAsDictionaryEntry(currentElement.ChildNodes[idx2]));
                        idx2++;
                    }
                    return someArray;

                // The boolean value is carried as the string "true" or "false".
                case ("true"):
                case ("false"):
                    //this property is just the name
                    return currentElement.Name;
            }
            return null;
        }

        private static String GetURLDecodeOfString(String str)
        {
            // Note: the xml 'Location' element is URL-encoded
            if (str == null)
            {
                Debug.WriteLine("Error - string provided is null!");
                return null;
            }
            try
            {
                str = str.Replace("+", "%2b");
                String convertedString = HttpUtility.UrlDecode(str);
                if (convertedString.StartsWith("file://localhost/"))
                {
                    convertedString = convertedString.Replace("file://localhost/", "");
                }
                // Text that is not an absolute URI after stripping throws UriFormatException,
                // which is logged and turned into null.
                Uri decodedUri = new Uri(convertedString, UriKind.Absolute);
                return decodedUri.LocalPath;
            }
            catch (Exception e)
            {
                TorriVo.LogViewer.LogEvent("error getting URL Decode of " + str + " - " + e.ToString());
                return null;
            }
        }
        //end getURLDecodeOfString.

        public static Dictionary<string,object> LoadiTunesLibrary(string itunesLibraryXMLPath)
        {
            // A null or missing path returns null without logging.
            if (itunesLibraryXMLPath == null) { return null; }
            if (!File.Exists(itunesLibraryXMLPath)) { return null; }
            try
            {
                XmlTextReader tReader = new XmlTextReader(itunesLibraryXMLPath);
                // DTD processing is ignored and both resolvers are null, so the plist's DOCTYPE is
                // neither fetched nor validated.
                tReader.XmlResolver = null;
                XmlReaderSettings settings = new XmlReaderSettings();
                settings.DtdProcessing = DtdProcessing.Ignore;
                settings.ValidationType = ValidationType.None;
                settings.XmlResolver = null;
                XmlReader reader = XmlReader.Create(tReader, settings);
                // ReadStartElement throws XmlException unless the root is plist, and moves past
                // that tag, so the document is loaded from the element after it.
                reader.ReadStartElement("plist");
                if (!Object.ReferenceEquals(reader, "None") && reader != null)
                {
                    TorriVo.LogViewer.LogEvent("Located the iTunes library file:" + itunesLibraryXMLPath);
                    XmlDocument doc = new XmlDocument();
                    doc.Load(reader);
                    // The first node of the loaded document is cast to a dictionary; a top level
                    // that is not a dict throws InvalidCastException, which is caught below and
                    // gives null.
                    Dictionary<string, object> deviceiTunesLibraryDict = (Dictionary<string, object>)ReadKeyAsDictionaryEntry(doc.ChildNodes[0]);
                    reader.Close();
                    return deviceiTunesLibraryDict;
                }
                else
                {
                    TorriVo.LogViewer.LogEvent("Unable to find iTunes library files.");
                    return null;
                }
            } catch (Exception e)
            {
                TorriVo.LogViewer.LogEvent("Exception in loadITunesMusicLibrary: " + e.ToString());
                TorriVo.LogViewer.LogEvent("Unable to load music library at the following path: " + itunesLibraryXMLPath);
                return null;
            }
        }

        /// <summary>
        /// Same reading steps as LoadiTunesLibrary, but from bytes and with no try block, so
        /// malformed XML throws to the caller; the result may be a dictionary, an ArrayList or a
        /// string, depending on the top-level element.
        /// </summary>
        public static object ConvertPlistStringToDictionaryOrArray(byte[] plistString)
        {
            if (plistString == null) { return null; }
            
            XmlTextReader tReader = new XmlTextReader(new MemoryStream(plistString));
            tReader.XmlResolver = null;
            XmlReaderSettings settings = new XmlReaderSettings();
            settings.DtdProcessing = DtdProcessing.Ignore;
            settings.ValidationType = ValidationType.None;
            settings.XmlResolver = null;
            XmlReader reader = XmlReader.Create(tReader, settings);
            reader.ReadStartElement("plist");
            if (!Object.ReferenceEquals(reader, "None") && reader != null)
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(reader);
                object plistDict = ReadKeyAsDictionaryEntry(doc.ChildNodes[0]);
                reader.Close();
                return plistDict;
            }
            else
            {
                TorriVo.LogViewer.LogEvent("Unable to load plist.");
                return null;
            }
        }

        public static List<MPiTunesTrack> GetAlliTunesTracks(Dictionary<string, object> iTunesLibraryDict) {
            // Returns null for a null dictionary and an empty list when there is no Tracks key.
            if (iTunesLibraryDict == null) { return null; }
            List<MPiTunesTrack> iTunesTrackList = new List<MPiTunesTrack>();

            Dictionary<string, object> iTunesTracks = null;
            if (iTunesLibraryDict.ContainsKey("Tracks"))
            {
                iTunesTracks = (Dictionary<string, object>)iTunesLibraryDict["Tracks"];
                // Each value under Tracks is cast to a dictionary; keys absent from an entry leave
                // the matching property null.
                foreach (Dictionary<string,object> iTunesTrack in iTunesTracks.Values)
                {
                    MPiTunesTrack track = new MPiTunesTrack();
                    if (iTunesTrack.ContainsKey("Track ID"))
                    {
                        // Track ID arrives as text because ReadKeyAsDictionaryEntry returns
                        // integers as strings.
                        track.TrackID = (String)iTunesTrack["Track ID"];
                    }
                    if (iTunesTrack.ContainsKey("Persistent ID"))
                    {
                        track.PersistentID = (String)iTunesTrack["Persistent ID"];
                    }
                    if (iTunesTrack.ContainsKey("Name"))
                    {
                        // Text fields are HTML-decoded, turning entities such as &amp; back into
                        // characters.
                        track.Title = HttpUtility.HtmlDecode((String)iTunesTrack["Name"]);
                    }
                    if (iTunesTrack.ContainsKey("Artist"))
                    {
                        track.Artist = HttpUtility.HtmlDecode((String)iTunesTrack["Artist"]);
                    }
                    if (iTunesTrack.ContainsKey("Album"))
                    {
                        track.Album = HttpUtility.HtmlDecode((String)iTunesTrack["Album"]);
                    }
                    if (iTunesTrack.ContainsKey("Genre"))
                    {
                        track.Genre = HttpUtility.HtmlDecode((String)iTunesTrack["Genre"]);
                    }
                    if (iTunesTrack.ContainsKey("Kind"))
                    {
                        track.Kind = HttpUtility.HtmlDecode((String)iTunesTrack["Kind"]);
                    }
                    if (iTunesTrack.ContainsKey("Location"))
                    {
                        // Location is a file URL, decoded to a local path, or null if it cannot be
                        // parsed.
                        track.Location = GetURLDecodeOfString((String)iTunesTrack["Location"]);
                    }
                    if (iTunesTrack.ContainsKey("Comments"))
                    {
                        track.Comments = HttpUtility.HtmlDecode((String)iTunesTrack["Comments"]);
                    }
                    if (iTunesTrack.ContainsKey("Track Type"))
                    {
                        // The stored text is compared with "Remote" later, during matching.
                        track.TrackType = (String)iTunesTrack["Track Type"];
                    }
                    iTunesTrackList.Add(track);
                }
            }
            return iTunesTrackList;

        }

        //Add iTunes Ringtones dir to the list
        static void AddiTunesRingtones(List<MPiTunesTrack> iTunesTrackList, String libXmlPath)
        {
            try {
                // The folder is taken from the directory holding the library XML; any exception,
                // including one from adding to the list, is ignored, and files added before it
                // stay.
                String iTunesFolder = Path.GetDirectoryName(libXmlPath);
                String ringtoneFolder = Path.Combine(iTunesFolder, "Ringtones");
                if (Directory.Exists(ringtoneFolder))
                {
                    // Passing true tags each file found as a ringtone.
                    RecurseRtVmAdd(iTunesTrackList, ringtoneFolder, true);
                }
            }
            catch (Exception)
            {
                //nothing; just totally skip the step
            }
        }

        //Add iTunes VoiceMemos dir to the list
        static void AddiTunesVoiceMemos(List<MPiTunesTrack> iTunesTrackList, String libXmlPath)
        {
            try
            {
                String iTunesFolder = Path.GetDirectoryName(libXmlPath);
                String vmSubdir = Path.Combine(iTunesFolder, "Voice Memos");
                if (Directory.Exists(vmSubdir))
                {
                    // Passing false tags each file found as a voice memo.
                    RecurseRtVmAdd(iTunesTrackList, vmSubdir, false);
                }
            }
            catch (Exception)
            {
                //nothing; just totally skip the step
            }
        }

        //This function goes through a Ringtones or VoiceMemos directories (checks the dirs and all subdirs)
        //and adds encountered media to the list
        static void RecurseRtVmAdd(List<MPiTunesTrack> iTunesTrackList, String pathSoFar, Boolean ringtoneElseVM)
        {
            //Start with the directories
            foreach (String sDirectory in Directory.EnumerateDirectories(pathSoFar))
            {
                // Subdirectories are walked before the folder's own files, so deeper files are
                // added first.
                RecurseRtVmAdd(iTunesTrackList, sDirectory, ringtoneElseVM);
            }

            //moving on to the files, check if each is audio...
            foreach (string sFile in Directory.EnumerateFiles(pathSoFar))
            {
                IEPreviewType fileType = MPUtilities.PreviewTypeWithFileName(sFile);
                // Only files whose preview type is Audio or Voicemail are added, titled with the
                // file name minus its extension and with TrackType set to File.
                if (fileType == IEPreviewType.Audio || fileType == IEPreviewType.Voicemail)
                {
                    MPiTunesTrack track = new MPiTunesTrack();
                    track.Title = Path.GetFileNameWithoutExtension(sFile);
                    track.Location = sFile;
                    track.TrackType = "File";
                    if (ringtoneElseVM) { track.IsRingtone = true; }
                    else { track.IsVoiceMemo = true; }
                    iTunesTrackList.Add(track);
                }
            }
        }//end RecurseRtVmAdd

        //matches device tracks to iTunes tracks (for location on filesystem)
        static public void MatchDeviceTracksToiTunesTracks(ref List<MPMediaTrack> deviceMediaTracks)
        {
            String locOfXMLFile = MPiTunesUtilities.GetLocationOfITunesMusicLibraryXMLFile(true);
            // Returns early when no library XML location is found.
            if (String.IsNullOrEmpty(locOfXMLFile)) { return; }
            Dictionary<String, Object> iTunesLibraryDict = LoadiTunesLibrary(locOfXMLFile);
            List<MPiTunesTrack> iTunesTrackList = GetAlliTunesTracks(iTunesLibraryDict);

            AddiTunesRingtones(iTunesTrackList, locOfXMLFile);
            AddiTunesVoiceMemos(iTunesTrackList, locOfXMLFile);

            // When the library could not be loaded the list is null, and no device track is
            // touched, not even hasCheckedForiTunesMatch.
            if (iTunesTrackList == null) { return; }
            //We're going to be mutating the deviceMediaTrack object to see if there's a real track on the computer that matches
            //(there will be if the track is in the PC iTunes library)
            foreach (MPMediaTrack deviceMediaTrack in deviceMediaTracks)
            {
                // Every device track is flagged as checked, whether or not a match is found.
                deviceMediaTrack.hasCheckedForiTunesMatch = true;
                foreach (MPiTunesTrack iTunesTrack in iTunesTrackList)
                {
                    // Matching uses MPMediaTrack.Equals with an iTunes track; the first match
                    // whose Location exists on disk wins and ends the inner loop.
                    if (deviceMediaTrack.Equals(iTunesTrack)) {
                        if (iTunesTrack.Location != null && File.Exists(iTunesTrack.Location)) {
                            deviceMediaTrack.matchediTunesTrack = iTunesTrack;
                            deviceMediaTrack.existsIniTunes = true;
                            deviceMediaTrack.status = iExplorer.MPMediaTrackStatus.OnDeviceAndPC; //now we know we can transfer FROM device TO PC
                            deviceMediaTrack.locationOnComputer = iTunesTrack.Location;
                            deviceMediaTrack.iTunesTrackID = iTunesTrack.TrackID;
                            break; 

                        } else if (iTunesTrack.TrackType == "Remote") {
                            // A remote match sets the same fields except locationOnComputer and
                            // does not break, so a later match with an existing file, or another
                            // remote match, overwrites them.
                            deviceMediaTrack.matchediTunesTrack = iTunesTrack;
                            deviceMediaTrack.existsIniTunes = true;
                            deviceMediaTrack.status = iExplorer.MPMediaTrackStatus.OnDeviceAndPC; //now we know we can transfer FROM device TO PC
                            deviceMediaTrack.iTunesTrackID = iTunesTrack.TrackID;
                            //limitation: we don't find HOW the remote track came to the iTunes library
                        }
                    }
                }//end iTunes Track for loop
            }//end deviceTrack foreach
            return;
        }

    }
}
