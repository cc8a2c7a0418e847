/*
 * Maps a FileSystemItem's NavbarIcon to a navigation-bar image loaded from the application's
 * packed resources, for use in one-way XAML bindings. The switch pairs each icon type with a file
 * name under Images/NavBar Icons, and the converter only pulls the icon type off the bound item;
 * types with no image yield null, so the bound image shows nothing.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace iExplorer
{
	[ValueConversion(typeof(string), typeof(Boolean))]
	public class NavBarIconTypeToImageConverter : IValueConverter
	{
		/// <summary>
		/// Shared instance so XAML can reference the converter through x:Static instead of
		/// declaring a resource.
		/// </summary>
		public static NavBarIconTypeToImageConverter Instance = new NavBarIconTypeToImageConverter();

		private static System.Windows.Media.Imaging.BitmapImage GetNavbarImageWithFilename(string imgName)
		{
			return new System.Windows.Media.Imaging.BitmapImage(new Uri("pack://application:,,,/Images/NavBar Icons/" + imgName));
		}

		/// <summary>
		/// Also callable directly with an icon type, returning the same image Convert would for an
		/// item carrying that icon.
		/// </summary>
		public static System.Windows.Media.Imaging.BitmapImage GetNavbarImageWithNavbarIcon(NavbarIconType nbit)
		{
			switch (nbit)
			{
				case NavbarIconType.Add:
					return GetNavbarImageWithFilename("Add.png");
				// Several types share artwork: AddressBook uses Contacts.png, Home and Media both
				// use House.png, MediaLibrary and Music both use Music.png.
				case NavbarIconType.AddressBook:
					return GetNavbarImageWithFilename("Contacts.png");
				case NavbarIconType.AirDrop:
					return GetNavbarImageWithFilename("AirDrop.png");
				case NavbarIconType.Apps:
					return GetNavbarImageWithFilename("Apps.png");
				case NavbarIconType.Audiobook:
					return GetNavbarImageWithFilename("Audiobooks.png");
				// Backup has no image and returns null, the same as the default case.
				case NavbarIconType.Backup:
					return null;
				case NavbarIconType.Bookmark:
					return GetNavbarImageWithFilename("Bookmarks.png");
				case NavbarIconType.Book:
					return GetNavbarImageWithFilename("Book.png");
				case NavbarIconType.Calendar:
					return GetNavbarImageWithFilename("Calendar.png");
				case NavbarIconType.CallHistory:
					return GetNavbarImageWithFilename("CallHistory.png");
				case NavbarIconType.Camera:
					return GetNavbarImageWithFilename("Camera.png");
				case NavbarIconType.Desktop:
					return GetNavbarImageWithFilename("Desktop.png");
				case NavbarIconType.Documents:
					return GetNavbarImageWithFilename("Documents.png");
				case NavbarIconType.EventPhotoAlbum:
					return GetNavbarImageWithFilename("Events.png");
				case NavbarIconType.FacePhotoAlbum:
					return GetNavbarImageWithFilename("Faces.png");
				case NavbarIconType.Folder:
					return GetNavbarImageWithFilename("Folder.png");
				case NavbarIconType.GenericPhotoAlbum:
					return GetNavbarImageWithFilename("Album.png");
				case NavbarIconType.Home:
					return GetNavbarImageWithFilename("House.png");
				case NavbarIconType.iCloud:
					return GetNavbarImageWithFilename("iCloud.png");
				case NavbarIconType.InternalDisk:
					return GetNavbarImageWithFilename("InternalDisk.png");
				case NavbarIconType.iPad:
					return GetNavbarImageWithFilename("iPad.png");
				case NavbarIconType.iPhone:
					return GetNavbarImageWithFilename("iPhone.png");
				// iPod maps to the classic-style image, while iPodTouch has its own.
				case NavbarIconType.iPod:
					return GetNavbarImageWithFilename("iPodClassic.png");
				case NavbarIconType.iPodTouch:
					return GetNavbarImageWithFilename("iPodTouch.png");
				case NavbarIconType.iTunesU:
					return GetNavbarImageWithFilename("iTunesU.png");
				case NavbarIconType.Media:
					return GetNavbarImageWithFilename("House.png");
				case NavbarIconType.MediaLibrary:
					return GetNavbarImageWithFilename("Music.png");
				case NavbarIconType.Movie:
					return GetNavbarImageWithFilename("Movies.png");
				case NavbarIconType.Music:
					return GetNavbarImageWithFilename("Music.png");
				case NavbarIconType.Notes:
					return GetNavbarImageWithFilename("Notes.png");
				case NavbarIconType.Photo:
					return GetNavbarImageWithFilename("Photos.png");
				case NavbarIconType.PhotoStream:
					return GetNavbarImageWithFilename("PhotoStream.png");
				case NavbarIconType.Playlist:
					return GetNavbarImageWithFilename("Playlist.png");
				case NavbarIconType.Podcast:
					return GetNavbarImageWithFilename("Podcast.png");
				// Purchased reuses the playlist image.
				case NavbarIconType.Purchased:
					return GetNavbarImageWithFilename("Playlist.png");
				// Recorded videos reuse the movie image.
				case NavbarIconType.RecordedVideos:
					return GetNavbarImageWithFilename("Movies.png");
				case NavbarIconType.Remove:
					return GetNavbarImageWithFilename("Remove.png");
				case NavbarIconType.RemovableDisk:
					return GetNavbarImageWithFilename("RemovableDisk.png");
				case NavbarIconType.Ringtone:
					return GetNavbarImageWithFilename("Ringtones.png");
				case NavbarIconType.Root:
					return GetNavbarImageWithFilename("Root.png");
				case NavbarIconType.Safari:
					return GetNavbarImageWithFilename("Safari.png");
				case NavbarIconType.SmartPlaylist:
					return GetNavbarImageWithFilename("SmartPlaylists.png");
				case NavbarIconType.SMS:
					return GetNavbarImageWithFilename("Messages.png");
				case NavbarIconType.TvShow:
					return GetNavbarImageWithFilename("TVShows.png");
				case NavbarIconType.VoiceMail:
					return GetNavbarImageWithFilename("Voicemail.png");
				case NavbarIconType.VoiceMemo:
					return GetNavbarImageWithFilename("VoiceMemos.png");
				// Any icon type not listed above gets no image.
				default:
					return null;
			}
		}

		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Only FileSystemItem values are converted; anything else, null included, returns
			// null.
			if (value is FileSystemItem item)
				return GetNavbarImageWithNavbarIcon(item.NavbarIcon);

			return null;
		}

		/// <summary>
		/// Bindings using this converter must be one-way, since converting back throws.
		/// </summary>
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotSupportedException("Cannot convert back");
		}
	}
}
