using System;
using System.Linq;

using iTunesLib;
using System.Windows;
using System.Diagnostics;
using System.Windows.Controls;
using System.IO;
using System.Security.Cryptography;

using TorriVo;
using iExplorer.Properties;

namespace iExplorer.Utilities
{
    /// <summary>
    /// Manages different operations related to accessing and modifying iTunes components.
    /// </summary>
    internal class MPiTunesUtilities
    {
        #region Variables

        /// <summary>
        /// Created lazily on first access and kept for the life of the process.
        /// </summary>
        private static iTunesApp _iTunesApplication;
        private static String _locationOfITunesMusicLibraryXMLFile;

        #endregion

        #region Accessors

        /// <summary>
        /// Null when iTunes can't be created; the next read tries again.
        /// </summary>
        public static iTunesApp ITunesApplication
        {
            get
            {
                if (_iTunesApplication == null)
                    InitializeiTunesInterfaceIfNeeded();

                return _iTunesApplication;
            }
        }
        #endregion

        #region General

        /// <summary>
        /// Matches the exact process name "iTunes", without extension, across all processes.
        /// </summary>
        public static Boolean IsiTunesRunning()
        {
            foreach (Process process in Process.GetProcesses())
            {
                if (process.ProcessName == "iTunes")
                {
                    return true;
                }
            }

            return false;
        }

        public static Boolean IsiTunesCOMOpen()
        {
            Boolean success = false;
            try
            {
                // the presence of the iTunesApplication is not definite proof that iTunes is 'open'
                // since the user could have force-quit iTunes, which would leave the ItunesApp in memory,
                // (see http://lists.apple.com/archives/applescript-users/2010/Aug/msg00146.html)

                // doing a COM fetch of the LibraryPlaylist will fail if the iTunes process
                // has terminated but the ItunesApp is (wrongfully) still in memory.

                if (ITunesApplication != null)
                {
                    var trackCount = ITunesApplication.LibraryPlaylist;
                    success = true;
                }
            }
            catch (Exception)
            {
                // do nothing except return false
            }

            return success;
        }

        /// <summary>
        /// Stops at the first exception, leaving the COM object null. Returns true only when this
        /// call created it. ForceToForegroundOnDialog brings iTunes dialogs to the front.
        /// </summary>
        private static Boolean InitializeiTunesInterfaceIfNeeded()
        {
            Boolean success = false;

            while (_iTunesApplication == null)
            {
                try
                {
                    _iTunesApplication = new iTunesApp();
                    _iTunesApplication.ForceToForegroundOnDialog = true;
                    
                    success = true;
                }
                catch (Exception)
                {
                    break;
                }
            }

            return success;
        }

        public static Boolean IsiTunesXMLPathValid(String xmlPath)
        {
            if (!String.IsNullOrEmpty(xmlPath) && File.Exists(xmlPath))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Lookup order: cached value, saved setting, the My Music default, the COM LibraryXMLPath,
        /// then asking the user. The first result found is cached for later calls, whether or not
        /// it is saved. A path that came from settings is not saved again.
        /// </summary>
        public static String GetLocationOfITunesMusicLibraryXMLFile(Boolean saveResultsToUserSettings)
        {
            if (_locationOfITunesMusicLibraryXMLFile != null)
            {
                return _locationOfITunesMusicLibraryXMLFile;
            }

            // first try using the settings file; the XML path may already have been defined there
            if (IsiTunesXMLPathValid(iExplorer.Properties.Settings.Default.iTunesMusicLibraryXMLPath))
            {
                _locationOfITunesMusicLibraryXMLFile = iExplorer.Properties.Settings.Default.iTunesMusicLibraryXMLPath;

                LogViewer.LogEvent(1, "ITUNES UTIL: [via preferences] iTunes XML Found");
                LogViewer.LogEvent(1, "ITUNES UTIL: Using iTunes Library at " + _locationOfITunesMusicLibraryXMLFile);

                return _locationOfITunesMusicLibraryXMLFile;
            }

            // next try using the windows default (e.g. C:\Users\<user>\Music\iTunes\iTunes Music Library.xml
            String specialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic);
            String xmlPath = specialFolderPath + @"\iTunes\iTunes Music Library.xml";

            if (IsiTunesXMLPathValid(xmlPath))
            {
                _locationOfITunesMusicLibraryXMLFile = xmlPath;

                if (saveResultsToUserSettings)
                {
                    iExplorer.Properties.Settings.Default.iTunesMusicLibraryXMLPath = _locationOfITunesMusicLibraryXMLFile;
                    iExplorer.Properties.Settings.Default.Save();

                    LogViewer.LogEvent(1, "ITUNES UTIL: Saved iTunes Library XML Path to Preferences");
                }

                LogViewer.LogEvent(1, "ITUNES UTIL: [via Windows default] iTunes XML Found");
                LogViewer.LogEvent(1, "ITUNES UTIL: Using iTunes Library at " + _locationOfITunesMusicLibraryXMLFile);

                return _locationOfITunesMusicLibraryXMLFile;
            }

            // next try to find it using the iTunes Com Object
            if (ITunesApplication != null)
            {
                // The COM-reported path is taken as-is, without the existence check the earlier
                // steps use.
                _locationOfITunesMusicLibraryXMLFile = ITunesApplication.LibraryXMLPath;

                if (saveResultsToUserSettings)
                {
                    iExplorer.Properties.Settings.Default.iTunesMusicLibraryXMLPath = _locationOfITunesMusicLibraryXMLFile;
                    iExplorer.Properties.Settings.Default.Save();

                    LogViewer.LogEvent(1, "ITUNES UTIL: Saved iTunes Library XML Path to Preferences");
                }

                LogViewer.LogEvent(1, "ITUNES UTIL: [via iTunes COM] iTunes XML Found");
                LogViewer.LogEvent(1, "ITUNES UTIL: Using iTunes Library at " + _locationOfITunesMusicLibraryXMLFile);

                return _locationOfITunesMusicLibraryXMLFile;
            }

            // finally, query the user if none of the above worked
            if (!App.IsSilentMode)
            {
                MessageBox.Show("No valid iTunes Music Library.xml was found, click 'OK' to locate this file.", "iTunes Media Library could not be found.", MessageBoxButton.OK, MessageBoxImage.Error);

                // Cancelling the dialog yields "", which is cached and, when requested, saved like
                // any other result.
                _locationOfITunesMusicLibraryXMLFile = QueryUserForiTunesMusicLibraryXML();

                if (saveResultsToUserSettings)
                {
                    iExplorer.Properties.Settings.Default.iTunesMusicLibraryXMLPath = _locationOfITunesMusicLibraryXMLFile;
                    iExplorer.Properties.Settings.Default.Save();

                    LogViewer.LogEvent(1, "ITUNES UTIL: Saved iTunes Library XML Path to Preferences");
                }

                LogViewer.LogEvent(1, "ITUNES UTIL: [via user input] iTunes XML Found");
                LogViewer.LogEvent(1, "ITUNES UTIL: Using iTunes Library at " + _locationOfITunesMusicLibraryXMLFile);
            }

            // In silent mode, if nothing was found, this returns null without prompting.
            return _locationOfITunesMusicLibraryXMLFile;
        }

        /// <summary>
        /// Reopens the dialog after each invalid pick, through recursion, until a file that exists
        /// is chosen or the dialog is cancelled.
        /// </summary>
        public static String QueryUserForiTunesMusicLibraryXML()
        {
            System.Windows.Forms.OpenFileDialog openDialog = new System.Windows.Forms.OpenFileDialog();
            openDialog.Title = "Choose your desired copy of iTunes Music Library.xml";
            openDialog.Filter = "iTunes Media Libraries (*.xml)|*.xml";
            openDialog.RestoreDirectory = true;
            var result = openDialog.ShowDialog();
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                String xmlPath = openDialog.FileName;
                Boolean pathIsValid = IsiTunesXMLPathValid(xmlPath);

                if (pathIsValid)
                    return xmlPath;

                // recursively call this function if the user-input is invalid
                return QueryUserForiTunesMusicLibraryXML();
            }
            return "";
        }

        public static String GetLocationOfITunesMediaLibraryDirectory()
        {
            var result = Path.GetDirectoryName(GetLocationOfITunesMusicLibraryXMLFile(true));

            if (result != null)
            {
                result = Path.Combine(result, "iTunes Media");
            }

            return result;
        }
        #endregion

        #region MediaLibrary Management

        /// <summary>
        /// Podcast and VideoPodcast share "Podcasts", and unlisted types fall back to "Music".
        /// </summary>
        public static String GetCategoryFolderNameFromTrackType(MPMediaTrackType type)
        {
            switch (type)
            {
                case MPMediaTrackType.Music: return "Music";
                case MPMediaTrackType.Movie: return "Movies";
                case MPMediaTrackType.TvShow: return "TV Shows";
                case MPMediaTrackType.MusicVideo: return "Music Videos";
                case MPMediaTrackType.VoiceMemo: return "Voice Memos";
                case MPMediaTrackType.Podcast: return "Podcasts";
                case MPMediaTrackType.VideoPodcast: return "Podcasts";
                case MPMediaTrackType.Ringtone: return "Ringtones";
                case MPMediaTrackType.iTunesU: return "iTunes U";
                case MPMediaTrackType.AudioBook: return "Audiobooks";
                default: return "Music";
            }
        }
        #endregion

        /// <summary>
        /// An embedded track takes precedence. Otherwise it is looked up by persistent ID, and any
        /// failure returns null.
        /// </summary>
        public static IITTrack GetInternaliTunesTrack(MPMediaTrack track)
        {
            // some queried MPMediaTracks already have an iTunesTrack embedded into them
            // if so, return it
            if (track.iitTrack != null)
                return track.iitTrack;

            // some queried MPMediaTracks only have enough information to construct the iTunesTrack on the fly:
            if (track.matchediTunesTrack != null)
            {
                // get the persistent IDs (an identifier unique to each track)
                String trackPersistentID = track.matchediTunesTrack.PersistentID;

                // check to see if we need to initialize the iTunes Track object:
                iTunesApp app = MPiTunesUtilities.ITunesApplication;

                if (app != null)
                {
                    // the persistent ID is split into two p. str. each 8 chars long
                    // here we seperate the two strings and perform a Hex fetch
                    try
                    {
                        // The ID must be at least 16 hex characters; shorter IDs throw in
                        // Substring and end up returning null. HexNumber parsing wraps into Int32,
                        // so "89ABCDEF" becomes -1985229329 rather than overflowing.
                        int firstIDInt = Int32.Parse(trackPersistentID.Substring(0, 8), System.Globalization.NumberStyles.HexNumber);
                        int secondIDInt = Int32.Parse(trackPersistentID.Substring(8, 8), System.Globalization.NumberStyles.HexNumber);

                        // get the itunes track directly from the ItunesApp object
                        IITTrack itunesTrack = app.LibraryPlaylist.Tracks.get_ItemByPersistentID(firstIDInt, secondIDInt);

                        return itunesTrack;
                    }
                    catch (System.Exception)
                    {
                    }
                }
            }

            return null;
        }
    }
}
