using iExplorer.Database_Parsing.Backups.Media;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEMediaTrackInfoHUD.xaml
	/// </summary>
	internal partial class IEMediaTrackInfoHUD : Window
	{
		/// <summary>
		/// A single hidden window is reused for every track, so its position and state carry over
		/// between shows.
		/// </summary>
		private static IEMediaTrackInfoHUD _sharedInstance;

		public static IEMediaTrackInfoHUD SharedInstance
		{
			get
			{
				if (_sharedInstance == null)
				{
					_sharedInstance = new IEMediaTrackInfoHUD();
				}
				return _sharedInstance;
			}
		}

		/// <summary>
		/// The first instance built directly also becomes the shared one, so a window created in
		/// XAML or code and SharedInstance refer to the same object.
		/// </summary>
		public IEMediaTrackInfoHUD()
		{
			if (_sharedInstance == null)
			{
				_sharedInstance = this;
			}
			InitializeComponent();
		}


		/// <summary>
		/// Closing only hides the window, which keeps the shared instance usable; it is never
		/// disposed while the application runs.
		/// </summary>
		private void Window_Closing(object sender , CancelEventArgs e)
		{
			e.Cancel = true;                // Don't actually close the window...
			this.Visibility = Visibility.Hidden;    // ...just hide it
		}

		public void UpdateInfo(IEFSIMediaTrack trackFSI , string deviceName)
		{
			if (trackFSI == null)
				return;

			MPMediaTrack thisMediaTrack = trackFSI.Track;

			// Every field is reset first so values from the previously shown track never remain
			// when the new track lacks them.
			lbl_Title.Content = "";
			lbl_Artist.Content = "";
			lbl_Album.Content = "";
			lbl_Kind.Content = "";
			lbl_Time.Content = "";
			lbl_FileSize.Content = "";
			lbl_PlayCount.Content = "";
			lbl_BitRate.Content = "";
			lbl_Genre.Content = "";
			lbl_Year.Content = "";
			lbl_TrackNumber.Content = "";
			lbl_Composer.Content = "";
			lbl_iTunesStatus.Content = "No";
			tb_Location.Text = "On Device Only";

			img_AlbumArt.Source = trackFSI.MediaArtwork;

			if (!string.IsNullOrEmpty(thisMediaTrack.name))
				lbl_Title.Content = thisMediaTrack.name;
			if (!string.IsNullOrEmpty(thisMediaTrack.artist))
				lbl_Artist.Content = thisMediaTrack.artist;
			if (!string.IsNullOrEmpty(thisMediaTrack.album))
				lbl_Album.Content = thisMediaTrack.album;

			lbl_Rating.Content = trackFSI.RatingStars;

			if (!string.IsNullOrEmpty(thisMediaTrack.fileType))
				lbl_Kind.Content = thisMediaTrack.fileType;

			lbl_Time.Content = trackFSI.FormattedDuration;
			lbl_FileSize.Content = trackFSI.FormattedFileSize;
			lbl_PlayCount.Content = trackFSI.PlayCount;
			lbl_BitRate.Content = trackFSI.AudioBitRate;

			if (!string.IsNullOrEmpty(thisMediaTrack.genre))
				lbl_Genre.Content = thisMediaTrack.genre;

			lbl_Year.Content = trackFSI.Year;
			lbl_TrackNumber.Content = trackFSI.TrackNumberWithTrackCount;

			if (!string.IsNullOrEmpty(thisMediaTrack.composer))
				lbl_Composer.Content = thisMediaTrack.composer;

			// existsIniTunes is compared with true so that a false or null value leaves the
			// default "No".
			if (thisMediaTrack.existsIniTunes == true)
				lbl_iTunesStatus.Content = "Yes";

			if (!string.IsNullOrEmpty(thisMediaTrack.locationOnComputer))
				tb_Location.Text = thisMediaTrack.locationOnComputer;
		}

		/// <summary>
		/// Only the left button starts a drag; DragMove requires the left button to be down.
		/// </summary>
		private void Window_MouseDown(object sender , MouseButtonEventArgs e)
		{
			if (e.ChangedButton == MouseButton.Left)
				this.DragMove();
		}

		private void btn_Close_Click(object sender , RoutedEventArgs e) { this.Close(); }
	}
}
