/*
 * Finds cover art for a media track on a connected device by trying several sources in turn. It
 * first copies a separate artwork file from the device into a temp file, then reads a slice of the
 * shared media-library artwork file by the track's cache id. Next it tries the first picture in
 * the tags of the track's locally cached audio file, and last a bundled stock image. A source that
 * yields nothing or throws falls through to the next. The singleton members keep no state that the
 * static lookup methods use.
 */
using System;
using System.Windows.Media;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Media;

namespace iExplorer
{
    class MPMediaArtworkManager
    {
        const string MEDIA_LIBRARY_ARTWORK_PATH = "/iTunes_Control/iTunes/MediaLibrary-artwork.data";

        /// <summary>
        /// The first instance constructed becomes the shared one, and later constructions leave it
        /// unchanged.
        /// </summary>
        public MPMediaArtworkManager()
        {
            if (_sharedInstance == null)
                _sharedInstance = this;
        }

        private static MPMediaArtworkManager _sharedInstance = null;
        /// <summary>
        /// Creates an instance lazily if none has been constructed before the first access.
        /// </summary>
        public static MPMediaArtworkManager SharedInstance
        {
            get
            {
                if (_sharedInstance == null)
                    _sharedInstance = new MPMediaArtworkManager();
                return _sharedInstance;
            }
        }

        /// <summary>
        /// Returns null only for a null trackFSI, and each later source that fails hands over to
        /// the next.
        /// </summary>
        public static ImageSource GetArtworkImageForTrack(IEFSIMediaTrack trackFSI)
        {
            if (trackFSI == null)
                return null;

            MPMediaTrack track = trackFSI.Track;

            if (track.artworkFilePath != null && track.artworkFilePath.Length > 0)
            {
                try
                {
                    // A zero-length device file is skipped, and any device or decode exception is
                    // swallowed so the cache-id lookup runs next.
                    if (track.parentDDM.DeviceRootFSI.Device.ServiceAFC.GetDeviceFile(track.artworkFilePath).FileSize > 0)
                    {
                        string artworkCachePath = System.IO.Path.GetTempFileName();
                        // GetTempFileName creates a file such as "tmp1A.tmp", and ChangeExtension
                        // turns that path into "tmp1A.jpg" for a ".jpg" artwork path, so the copy
                        // goes to this new path.
                        artworkCachePath = Path.ChangeExtension(artworkCachePath, Path.GetExtension(track.artworkFilePath));
                        track.parentDDM.DeviceRootFSI.Device.ServiceAFC.CopyToComputer(track.artworkFilePath, artworkCachePath);
                        System.Windows.Media.Imaging.BitmapImage img = new System.Windows.Media.Imaging.BitmapImage();
                        img.BeginInit();
                        img.UriSource = new Uri(artworkCachePath, UriKind.RelativeOrAbsolute);
                        // With both dimensions set, WPF decodes to exactly 320 by 320 and does not
                        // keep the aspect ratio.
                        img.DecodePixelWidth = 320;
                        img.DecodePixelHeight = 320;
                        img.EndInit();
                        return img;
                    }
                }
                catch (Exception)
                {
                }
            }

            // Needs a positive cache id that also exists as a key in the collection's artwork
            // dictionary.
            if (track.artwork_cache_id > 0 &&
                track.parentDDM.MediaCollection.MediaArtwork != null &&
                track.parentDDM.MediaCollection.MediaArtwork.ContainsKey(track.artwork_cache_id))
            {
                MPMediaArtworkInfo artworkInfo = track.parentDDM.MediaCollection.MediaArtwork[track.artwork_cache_id];

                ImageSource artworkImage = GetiOS5ImageFromMLDB(trackFSI, artworkInfo);
                if (artworkImage != null)
                    return artworkImage;
            }

            string filePath = trackFSI.CachedFilePath;
            // Without a local copy of the audio file, there are no tags to read.
            if (filePath == null) { return GetStockArtworkForMediaTrack(track); }

            try
            {
                TagLib.File tagFile = TagLib.File.Create(filePath);
                if (tagFile == null)
                    return GetStockArtworkForMediaTrack(track);

                if (tagFile.Tag.Pictures.Length == 0)
                    return GetStockArtworkForMediaTrack(track);
                // Only the first embedded picture is used, even when the tags hold several.
                var picData = tagFile.Tag.Pictures[0].Data.Data;

                Image origImage = Image.FromStream(new MemoryStream(picData));

                System.Windows.Media.Imaging.BitmapImage bmp = new System.Windows.Media.Imaging.BitmapImage();
                bmp.BeginInit();

                MemoryStream ms = new MemoryStream();
                // The picture is re-encoded to BMP in memory through System.Drawing before WPF
                // loads it.
                origImage.Save(ms, ImageFormat.Bmp);
                // Save leaves the position at the end, so the stream is rewound for BitmapImage to
                // read from the start.
                ms.Seek(0, SeekOrigin.Begin);
                bmp.StreamSource = ms;

                bmp.EndInit();
                return bmp;
            }
            catch (Exception)
            {
            }

            return GetStockArtworkForMediaTrack(track);
        }

        public static System.Windows.Media.Imaging.BitmapImage GetStockArtworkForMediaTrack(MPMediaTrack track)
        {
            // Tracks stored only in iCloud get a cloud placeholder, and the rest get the generic
            // artwork from application resources.
            string filename = track.DeviceFileIsInICloud ? "cloud-preview.png" : "Media/Generic Artwork 512.png";
            return new System.Windows.Media.Imaging.BitmapImage(new Uri(@"pack://application:,,,/Images/" + filename));
        }


        /// <summary>
        /// Reads artworkInfo.length bytes at artworkInfo.offset from the shared artwork file, and
        /// returns null on a null track, an unmatched format, or any exception.
        /// </summary>
        public static ImageSource GetiOS5ImageFromMLDB(IEFSIMediaTrack trackFSI, MPMediaArtworkInfo artworkInfo)
        {
            try
            {
                if (trackFSI == null)
                    return null;

                var mediaLibraryArtwork = trackFSI.Track.parentDDM.DeviceRootFSI.Device.ServiceAFC.GetDeviceFile(MEDIA_LIBRARY_ARTWORK_PATH);
                ulong fileSize = mediaLibraryArtwork.FileSize;

                var artworkData = mediaLibraryArtwork.ReadBytes(artworkInfo.offset, artworkInfo.length, true);

                // Only this one format id is decoded here, and any other returns null so the
                // caller moves on to the tag source.
                if (artworkInfo.format_id == 268500717)
                {
                    return System.Windows.Media.Imaging.BitmapFrame.Create(new MemoryStream(artworkData),
                        System.Windows.Media.Imaging.BitmapCreateOptions.None,
                        System.Windows.Media.Imaging.BitmapCacheOption.OnLoad);
                }

                return null;
            }
            catch (Exception) { }

            return null;
        }
    }
}
