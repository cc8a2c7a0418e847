/*
 * Edits the iTunes library XML location and four import options. On construction, an empty stored
 * path is first replaced with a default under the user's My Music folder, then shown in a text
 * box. The browse and auto-find buttons only update that text box. The "do not duplicate" box is
 * enabled only while the "detect existing items" box is checked, and that rule is re-applied after
 * every load or reset. SavePreferences copies the text box and the four boxes into the settings
 * and saves them.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using iExplorer.Utilities;
using Microsoft.Win32;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEPreferenceiTunes.xaml
    /// </summary>
    internal partial class IEPreferenceiTunes : UserControl
    {
        // ======================================================================================
        //      Constructor
        // ======================================================================================
        public IEPreferenceiTunes()
        {
            InitializeComponent();

            InitializeCurrentiTunesSettings();
        }


        public void RestoreDefaults()
        {
            cb_AddAllItemsToiExplorerPlaylist.IsChecked = true;
            cb_DetectIfItemsExistIniTunes.IsChecked = true;
            cb_DoNotDuplicateiTunesItems.IsChecked = true;
            cb_DoNotDuplicateReferencesInPlaylists.IsChecked = false;

            // Setting IsChecked from code does not raise Click, so the handler is called directly
            // to re-apply the enable rule.
            cb_DetectIfItemsExistIniTunes_Click(this, null);
        }

        private void InitializeCurrentiTunesSettings()
        {
            // iTunes Location
            if (String.IsNullOrEmpty(Properties.Settings.Default.iTunesMusicLibraryXMLPath))
            {
                // The default path is the MyMusic folder path followed by \iTunes\iTunes Music
                // Library.xml.
                Properties.Settings.Default.iTunesMusicLibraryXMLPath = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic) + @"\iTunes\iTunes Music Library.xml";
                // This Save runs during construction, so the default path is stored even if the
                // dialog is later cancelled.
                Properties.Settings.Default.Save();
            }
            tb_LibraryLocation.Text = Properties.Settings.Default.iTunesMusicLibraryXMLPath;

            // Import Options
            cb_AddAllItemsToiExplorerPlaylist.IsChecked = Properties.Settings.Default.ImportTracksToiExplorerPlaylist;
            cb_DetectIfItemsExistIniTunes.IsChecked = Properties.Settings.Default.CheckiTunesForExistingTracks;
            cb_DoNotDuplicateiTunesItems.IsChecked = Properties.Settings.Default.DoNotRecopyDuplicates;
            cb_DoNotDuplicateReferencesInPlaylists.IsChecked = Properties.Settings.Default.DoNotDuplicateReferencesInPlaylists;

            // Brings the enabled state of cb_DoNotDuplicateiTunesItems in line with the loaded
            // value of the detect box.
            cb_DetectIfItemsExistIniTunes_Click(this, null);
        }

        public void SavePreferences()
        {
            // The text is stored as typed; this method does not check whether the file exists.
            Properties.Settings.Default.iTunesMusicLibraryXMLPath = tb_LibraryLocation.Text;

            Properties.Settings.Default.ImportTracksToiExplorerPlaylist = cb_AddAllItemsToiExplorerPlaylist.IsChecked.Value;
            Properties.Settings.Default.CheckiTunesForExistingTracks = cb_DetectIfItemsExistIniTunes.IsChecked.Value;
            Properties.Settings.Default.DoNotRecopyDuplicates = cb_DoNotDuplicateiTunesItems.IsChecked.Value;
            Properties.Settings.Default.DoNotDuplicateReferencesInPlaylists = cb_DoNotDuplicateReferencesInPlaylists.IsChecked.Value;

            Properties.Settings.Default.Save();
        }

        private void btn_ChangeLibrary_Click(object sender, RoutedEventArgs e)
        {
            string dbPath = MPiTunesUtilities.QueryUserForiTunesMusicLibraryXML();
            // A null or empty result leaves the current path untouched.
            if (!String.IsNullOrEmpty(dbPath))
            {
                tb_LibraryLocation.Text = dbPath;
            }
        }

        private void btn_AutofindLibrary_Click(object sender, RoutedEventArgs e)
        {
            string dbPath = MPiTunesUtilities.GetLocationOfITunesMusicLibraryXMLFile(false);
            if (!String.IsNullOrEmpty(dbPath))
            {
                tb_LibraryLocation.Text = dbPath;
            }
        }

        private void cb_DetectIfItemsExistIniTunes_Click(object sender, RoutedEventArgs e)
        {
            // Disabling does not change the checked state, so a disabled box is still saved with
            // its last value.
            cb_DoNotDuplicateiTunesItems.IsEnabled = cb_DetectIfItemsExistIniTunes.IsChecked.Value;
        }
    }
}
