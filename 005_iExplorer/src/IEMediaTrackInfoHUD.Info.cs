/*
 * Fills the track info HUD from a device media track: each label is first reset to a blank or
 * default, then set from the track wherever it has a value, so nothing from a previously shown
 * track stays behind.
 */
namespace iExplorer
{
	// The track the HUD shows (the media list's Track Info): moved here from the older HUD (IEMediaTrackInfoHUD.2.xaml.cs).
	public partial class IEMediaTrackInfoHUD
	{
		public void UpdateInfo(IEFSIMediaTrack trackFSI, string deviceName)
		{
			// A null track leaves every label as it was, still showing the last track.
			if (trackFSI == null)
				return;

			MPMediaTrack thisMediaTrack = trackFSI.Track;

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
			// These defaults stay unless the track says it exists in iTunes or has a location on
			// the computer.
			lbl_iTunesStatus.Content = "No";
			tb_Location.Text = "On Device Only";

			img_AlbumArt.Source = trackFSI.MediaArtwork;

			if (!string.IsNullOrEmpty(thisMediaTrack.name))
				lbl_Title.Content = thisMediaTrack.name;
			if (!string.IsNullOrEmpty(thisMediaTrack.artist))
				lbl_Artist.Content = thisMediaTrack.artist;
			if (!string.IsNullOrEmpty(thisMediaTrack.album))
				lbl_Album.Content = thisMediaTrack.album;

			// The item's formatted values are shown as given, with no emptiness check, unlike the
			// raw text fields.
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

			if (thisMediaTrack.existsIniTunes == true)
				lbl_iTunesStatus.Content = "Yes";

			if (!string.IsNullOrEmpty(thisMediaTrack.locationOnComputer))
				tb_Location.Text = thisMediaTrack.locationOnComputer;
		}
	}
}
