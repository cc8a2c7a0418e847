/*
 * Finds a display image for a media track by trying sources in order, and failures at each step
 * are swallowed so the next source is tried. It first tries an artwork file named by the track on
 * the device, then an entry in the media library artwork file located by the track's cache id.
 * Next comes the first picture embedded in the cached audio file's tags, and last a bundled
 * generic artwork image.
 */
using System;
using System.Drawing;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.IO;
using TagLib;
using iExplorer.Utilities;

namespace iExplorer
{
    class MPMediaArtworkManager
    {
        /// <summary>
        /// Single file on the device holding artwork entries; GetiOS5ImageFromMLDB reads one
        /// entry's byte range from it.
        /// </summary>
        const string MEDIA_LIBRARY_ARTWORK_PATH = "/iTunes_Control/iTunes/MediaLibrary-artwork.data";
        static MPMediaArtworkManager _sharedInstance;
        /// <summary>
        /// The first instance constructed becomes the shared one; later instances are not
        /// registered.
        /// </summary>
        internal MPMediaArtworkManager()
        {
            if (_sharedInstance == null) _sharedInstance = this;
        }

        internal static MPMediaArtworkManager SharedInstance
        {
            get
            {
                // Created on first access when no instance exists yet.
                if (_sharedInstance == null)
                {
                    _sharedInstance = new MPMediaArtworkManager();
                }
                return _sharedInstance;
            }
        }

        static internal ImageSource GetArtworkImageForTrack(IEFSIMediaTrack trackFSI)
        {
            if (trackFSI == null) return null;
            MPMediaTrack track = trackFSI.Track;
            if (!String.IsNullOrEmpty(track.artworkFilePath))
            {
                try
                {
                    // A zero size skips this source; otherwise the file is copied to a temp path
                    // carrying the artwork's extension so the decoder can read it, and decoded at
                    // 320 by 320 pixels.
                    ulong artFileSize = track.parentDDM.DeviceRootFSI.Device.FileSize(track.artworkFilePath, "com.apple.afc");
                    if (artFileSize > 0)
                    {
                        string temppath = System.IO.Path.GetTempFileName();
                        temppath = Path.ChangeExtension(temppath, MPUtilities.getFileExtension(track.artworkFilePath));
                        track.parentDDM.DeviceRootFSI.Device.CopyFromDeviceToComputer(track.artworkFilePath, temppath, "com.apple.afc");
                        BitmapImage iphoneArt = new BitmapImage();
                        iphoneArt.BeginInit();
                        iphoneArt.UriSource = new Uri(temppath, UriKind.RelativeOrAbsolute);
                        iphoneArt.DecodePixelWidth = 320;
                        iphoneArt.DecodePixelHeight = 320;
                        iphoneArt.EndInit();
                        return iphoneArt;
                    }
                }
                catch (Exception ex)
                {
                }
            }
            // Tried only for a positive cache id that has an entry in the collection's artwork
            // map.
            if (track.artwork_cache_id > 0 && track.parentDDM.MediaCollection.AllMediaArtwork != null && track.parentDDM.MediaCollection.AllMediaArtwork.ContainsKey(track.artwork_cache_id))
            {
                MPMediaArtworkInfo artworkInfo = track.parentDDM.MediaCollection.AllMediaArtwork[track.artwork_cache_id];
                ImageSource iOS5Source = GetiOS5ImageFromMLDB(trackFSI, artworkInfo);
                if (iOS5Source != null)
                {
                    return iOS5Source;
                }
            }
            Image srcImage = null;
            try
            {
                var song = TagLib.File.Create(trackFSI.CachedFilePath);
                if (song == null) return new BitmapImage(new Uri("pack://application:,,,/Images/Media/Generic Artwork 512.png"));
                if (song.Tag.Pictures.Length > 0)
                {
                    // The first tag picture is loaded through System.Drawing, saved as BMP into a
                    // memory stream, and rewound so the WPF bitmap reads it from the start.
                    var bin = (Byte[])(song.Tag.Pictures[0].Data.Data);
                    srcImage = Image.FromStream(new MemoryStream(bin));
                    BitmapImage imageBitmapSource = new BitmapImage();
                    imageBitmapSource.BeginInit();
                    var ms = new MemoryStream();
                    srcImage.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp);
                    ms.Seek(0, SeekOrigin.Begin);
                    imageBitmapSource.StreamSource = ms;
                    imageBitmapSource.EndInit();
                    return imageBitmapSource;
                }
            }
            catch (Exception ex)
            {
            }
            return new BitmapImage( new Uri("pack://application:,,,/Images/Media/Generic Artwork 512.png"));
        }

        /// <summary>
        /// Copies artworkInfo.length bytes at artworkInfo.offset from the artwork data file, then
        /// closes that file. Only entries whose format_id equals the constant below are decoded;
        /// any other format or any exception gives null, which moves the caller on to the tag
        /// picture.
        /// </summary>
        internal static ImageSource GetiOS5ImageFromMLDB(IEFSIMediaTrack trackFSI, MPMediaArtworkInfo artworkInfo)
        {
            try
            {
                if (trackFSI == null) return null;
                MPMediaTrack track = trackFSI.Track;
                ulong mediaLibArtworkSize = track.parentDDM.DeviceRootFSI.Device.FileSize(MEDIA_LIBRARY_ARTWORK_PATH, "com.apple.afc");
                byte[] artBytes = track.parentDDM.DeviceRootFSI.Device.copyBytesFromDevice(MEDIA_LIBRARY_ARTWORK_PATH, Convert.ToUInt32(artworkInfo.offset), (uint)Convert.ToUInt32(artworkInfo.length), "com.apple.afc");
                track.parentDDM.DeviceRootFSI.Device.CloseFile(MEDIA_LIBRARY_ARTWORK_PATH, "com.apple.afc");
                if (artworkInfo.format_id == 0x1000FEED)
                {
                    MemoryStream stream = new MemoryStream(artBytes);
                    // OnLoad decodes the whole image now, so the result does not depend on the
                    // stream afterwards.
                    BitmapFrame bmp = BitmapFrame.Create(new MemoryStream( artBytes), BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                    return bmp;
                }
                return null;
            }
            catch (Exception ex)
            {
            }
            return null;
            
        }
    }
}
