/*
 * Maps navigation bar icon kinds to images, for use in WPF bindings. GetNavbarImageWithNavbarIcon
 * switches on an IENavbarIconType and loads the matching PNG from the application's Images/NavBar
 * Icons resources. Convert reads NavbarIcon from a bound file system item and passes it through
 * that switch. Several kinds share one image, and unlisted kinds give null. ConvertBack throws, so
 * the converter can only be used in one direction.
 */
using System;
using System.Windows.Data;
using System.Windows.Media.Imaging;

namespace iExplorer
{
    [ValueConversion(typeof(String), typeof(Boolean))]
    internal class NavBarIconTypeToImageConverter : IValueConverter
    {
        #region Implementation of IValueConverter
        /// <summary>
        /// A shared instance, so callers can reuse one converter instead of creating their own.
        /// </summary>
        public static NavBarIconTypeToImageConverter Instance = new NavBarIconTypeToImageConverter();

        /// <summary>
        /// Builds a pack URI into the application's own resources, for example ".../Images/NavBar
        /// Icons/Home.png". Each call creates a new BitmapImage.
        /// </summary>
        private static BitmapImage GetNavbarImageWithFilename(string imgName)
        {
            return new BitmapImage(new Uri("pack://application:,,,/Images/NavBar Icons/" + imgName));
        }

        /// <summary>
        /// Some kinds reuse another kind's image. Media shares Home.png, MediaLibrary shares
        /// Music.png, Purchased shares Playlist.png and RecordedVideos shares Movies.png.
        /// </summary>
        public static BitmapImage GetNavbarImageWithNavbarIcon(IENavbarIconType nbit)
        {
            switch (nbit)
            {
                case IENavbarIconType.AddressBook:
                    return GetNavbarImageWithFilename("AddressBook.png");
                case IENavbarIconType.AirDrop:
                    return GetNavbarImageWithFilename("AirDrop.png");
                case IENavbarIconType.Apps:
                    return GetNavbarImageWithFilename("Apps.png");
                case IENavbarIconType.Audiobook:
                    return GetNavbarImageWithFilename("Audiobooks.png");
                case IENavbarIconType.Backup:
                    return GetNavbarImageWithFilename("Backups.png");
                case IENavbarIconType.Bookmark:
                    return GetNavbarImageWithFilename("Bookmarks.png");
                case IENavbarIconType.Calendar:
                    return GetNavbarImageWithFilename("Calendar.png");
                case IENavbarIconType.CallHistory:
                    return GetNavbarImageWithFilename("CallHistory.png");
                case IENavbarIconType.Camera:
                    return GetNavbarImageWithFilename("Camera.png");
                case IENavbarIconType.Desktop:
                    return GetNavbarImageWithFilename("Desktop.png");
                case IENavbarIconType.Documents:
                    return GetNavbarImageWithFilename("Documents.png");
                case IENavbarIconType.EventPhotoAlbum:
                    return GetNavbarImageWithFilename("Events.png");
                case IENavbarIconType.FacePhotoAlbum:
                    return GetNavbarImageWithFilename("Faces.png");
                case IENavbarIconType.Folder:
                    return GetNavbarImageWithFilename("Folder.png");
                case IENavbarIconType.GenericPhotoAlbum:
                    return GetNavbarImageWithFilename("Album.png");
                case IENavbarIconType.Home:
                    return GetNavbarImageWithFilename("Home.png");
                case IENavbarIconType.InternalDisk:
                    return GetNavbarImageWithFilename("InternalDisk.png");
                case IENavbarIconType.iPad:
                    return GetNavbarImageWithFilename("iPad.png");
                case IENavbarIconType.iPhone:
                    return GetNavbarImageWithFilename("iPhone.png");
                case IENavbarIconType.iPod:
                    return GetNavbarImageWithFilename("iPodClassic.png");
                case IENavbarIconType.iPodTouch:
                    return GetNavbarImageWithFilename("iPodTouch.png");
                case IENavbarIconType.iTunesU:
                    return GetNavbarImageWithFilename("iTunesU.png");
                case IENavbarIconType.Media:
                    return GetNavbarImageWithFilename("Home.png");
                case IENavbarIconType.MediaLibrary:
                    return GetNavbarImageWithFilename("Music.png");
                case IENavbarIconType.Movie:
                    return GetNavbarImageWithFilename("Movies.png");
                case IENavbarIconType.Music:
                    return GetNavbarImageWithFilename("Music.png");
                case IENavbarIconType.Notes:
                    return GetNavbarImageWithFilename("Notes.png");
                case IENavbarIconType.Photo:
                    return GetNavbarImageWithFilename("Photos.png");
                case IENavbarIconType.PhotoStream:
                    return GetNavbarImageWithFilename("Photo-Stream.png");
                case IENavbarIconType.Playlist:
                    return GetNavbarImageWithFilename("Playlist.png");
                case IENavbarIconType.Podcast:
                    return GetNavbarImageWithFilename("Podcast.png");
                case IENavbarIconType.Purchased:
                    return GetNavbarImageWithFilename("Playlist.png");
                case IENavbarIconType.RecordedVideos:
                    return GetNavbarImageWithFilename("Movies.png");
                case IENavbarIconType.RemovableDisk:
                    return GetNavbarImageWithFilename("RemovableDisk.png");
                case IENavbarIconType.Ringtone:
                    return GetNavbarImageWithFilename("Ringtones.png");
                case IENavbarIconType.Root:
                    return GetNavbarImageWithFilename("Root.png");
                case IENavbarIconType.Safari:
                    return GetNavbarImageWithFilename("Safari.png");
                case IENavbarIconType.SmartPlaylist:
                    return GetNavbarImageWithFilename("SmartPlaylist.png");
                case IENavbarIconType.SMS:
                    return GetNavbarImageWithFilename("SMS.png");
                case IENavbarIconType.TvShow:
                    return GetNavbarImageWithFilename("TV-Shows.png");
                case IENavbarIconType.VoiceMail:
                    return GetNavbarImageWithFilename("Voicemail.png");
                case IENavbarIconType.VoiceMemo:
                    return GetNavbarImageWithFilename("VoiceMemos.png");
                // Any kind not listed above gets no image.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Matches only values whose immediate base type is IEFileSystemItem. Any other value,
        /// including a deeper subclass, yields null. The target type, parameter and culture are not
        /// used.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            Type type = value.GetType();
            if(type.BaseType == typeof(IEFileSystemItem))
            {
                IEFileSystemItem vItem = (IEFileSystemItem)value;
                return GetNavbarImageWithNavbarIcon(vItem.NavbarIcon);
            }
            return null;
        }

        /// <summary>
        /// Always throws, so bindings that use this converter must be one-way.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException("Cannot convert back");
        }
        #endregion
    }
}
