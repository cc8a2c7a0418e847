/*
 * Maps sixteen iTunes metadata settings one to one onto sixteen check boxes, in three groups:
 * basic (six), user (four) and extended (six). The constructor copies each setting into its box.
 * SavePreferences copies each box back and saves. Each group has a check-all and a check-none
 * button that only change its own boxes. RestoreDefaults reuses the three check-all handlers, so
 * the default is every field checked. Nothing is persisted until SavePreferences runs, so button
 * clicks alone change only the on-screen state.
 */
using System.Windows;
using System.Windows.Controls;
using System.Xml.Serialization;

using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEPreferenceMetadata.xaml
    /// </summary>
    internal partial class IEPreferenceMetadata : UserControl
    {
        //
        // Constructor
        //
        public IEPreferenceMetadata()
        {
            InitializeComponent();

            // Must follow InitializeComponent, because the cb_ fields are created by it.
            InitializeCurrentMetadataSettings();
        }

        #region Public methods

        /// <summary>
        /// The handlers never read sender or e, so passing this and null is enough to run them
        /// outside a real click.
        /// </summary>
        public void RestoreDefaults()
        {
            // We just need to trigger our existing 'CheckAll' events
            btn_BasicCheckAll_Click(this, null);
            // Together the three calls check all sixteen boxes. For example, a user who had only
            // Title checked ends with every field checked.
            btn_UserCheckAll_Click(this, null);
            btn_ExtendedCheckAll_Click(this, null);
        }

        #endregion

        //
        // Private methods
        //
        #region Private methods

        private void InitializeCurrentMetadataSettings()
        {
            // A bool setting converts directly to the bool? IsChecked, so both true and false
            // values are restored, not just true.
            cb_Title.IsChecked = Properties.Settings.Default.iTunesMetadataTitle;
            cb_Artist.IsChecked = Properties.Settings.Default.iTunesMetadataArtist;
            cb_Album.IsChecked = Properties.Settings.Default.iTunesMetadataAlbum;
            cb_Year.IsChecked = Properties.Settings.Default.iTunesMetadataYear;
            cb_TrackNumber.IsChecked = Properties.Settings.Default.iTunesMetadataTrackNumber;
            cb_Genre.IsChecked = Properties.Settings.Default.iTunesMetadataGenre;

            cb_Rating.IsChecked = Properties.Settings.Default.iTunesMetadataRating;
            cb_PlayCount.IsChecked = Properties.Settings.Default.iTunesMetadataPlayCount;
            cb_StartTime.IsChecked = Properties.Settings.Default.iTunesMetadataStartTime;
            cb_StopTime.IsChecked = Properties.Settings.Default.iTunesMetadataStopTime;

            cb_DiscNumber.IsChecked = Properties.Settings.Default.iTunesMetadataDiscNumber;
            cb_DiscCount.IsChecked = Properties.Settings.Default.iTunesMetadataDiscCount;
            cb_TrackCount.IsChecked = Properties.Settings.Default.iTunesMetadataTrackCount;
            cb_AlbumArtist.IsChecked = Properties.Settings.Default.iTunesMetadataAlbumArtist;
            cb_Composer.IsChecked = Properties.Settings.Default.iTunesMetadataComposer;
            cb_Comment.IsChecked = Properties.Settings.Default.iTunesMetadataComment;
        }
        
        /// <summary>
        /// IsChecked.Value throws if a box is in the null (indeterminate) state, so this relies on
        /// every box being two-state.
        /// </summary>
        public void SavePreferences()
        {
            // Each line is the inverse of the matching line in InitializeCurrentMetadataSettings;
            // a new field needs both lines, plus a line in its group's two button handlers.
            Properties.Settings.Default.iTunesMetadataTitle = cb_Title.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataArtist = cb_Artist.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataAlbum = cb_Album.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataYear = cb_Year.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataTrackNumber = cb_TrackNumber.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataGenre = cb_Genre.IsChecked.Value;

            Properties.Settings.Default.iTunesMetadataRating = cb_Rating.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataPlayCount = cb_PlayCount.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataStartTime = cb_StartTime.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataStopTime = cb_StopTime.IsChecked.Value;

            Properties.Settings.Default.iTunesMetadataDiscNumber = cb_DiscNumber.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataDiscCount = cb_DiscCount.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataTrackCount = cb_TrackCount.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataAlbumArtist = cb_AlbumArtist.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataComposer = cb_Composer.IsChecked.Value;
            Properties.Settings.Default.iTunesMetadataComment = cb_Comment.IsChecked.Value;

            // One Save call persists all sixteen values at once.
            Properties.Settings.Default.Save();
        }

        #endregion

        //
        // Event Handlers
        //
        #region Event handlers

        private void btn_BasicCheckAll_Click(object sender, RoutedEventArgs e)
        {
            // These six boxes are the same basic group as the first block in the load and save
            // methods.
            cb_Title.IsChecked = true;
            cb_Artist.IsChecked = true;
            cb_Album.IsChecked = true;
            cb_Year.IsChecked = true;
            cb_TrackNumber.IsChecked = true;
            cb_Genre.IsChecked = true;
        }
        private void btn_BasicCheckNone_Click(object sender, RoutedEventArgs e)
        {
            cb_Title.IsChecked = false;
            cb_Artist.IsChecked = false;
            cb_Album.IsChecked = false;
            cb_Year.IsChecked = false;
            cb_TrackNumber.IsChecked = false;
            cb_Genre.IsChecked = false;
        }

        /// <summary>
        /// The user group is the four boxes of the second block in the load and save methods.
        /// </summary>
        private void btn_UserCheckAll_Click(object sender, RoutedEventArgs e)
        {
            cb_Rating.IsChecked = true;
            cb_PlayCount.IsChecked = true;
            cb_StartTime.IsChecked = true;
            cb_StopTime.IsChecked = true;
        }
        private void btn_UserCheckNone_Click(object sender, RoutedEventArgs e)
        {
            cb_Rating.IsChecked = false;
            cb_PlayCount.IsChecked = false;
            cb_StartTime.IsChecked = false;
            cb_StopTime.IsChecked = false;
        }

        /// <summary>
        /// The extended group is the last six boxes of the load and save methods.
        /// </summary>
        private void btn_ExtendedCheckAll_Click(object sender, RoutedEventArgs e)
        {
            cb_DiscNumber.IsChecked = true;
            cb_DiscCount.IsChecked = true;
            cb_TrackCount.IsChecked = true;
            cb_AlbumArtist.IsChecked = true;
            cb_Composer.IsChecked = true;
            cb_Comment.IsChecked = true;
        }
        private void btn_ExtendedCheckNone_Click(object sender, RoutedEventArgs e)
        {
            // Clears only the extended group; the basic and user boxes keep their state.
            cb_DiscNumber.IsChecked = false;
            cb_DiscCount.IsChecked = false;
            cb_TrackCount.IsChecked = false;
            cb_AlbumArtist.IsChecked = false;
            cb_Composer.IsChecked = false;
            cb_Comment.IsChecked = false;
        }

        #endregion
    }
}
