/*
 * Plain containers for a parsed classic photo database: its albums, image records, file entries
 * and the device image format. They hold no logic. PodImageData compares its sub-images against
 * the large and small correlation IDs in PodDeviceImageFormat to choose a thumbnail, and reads
 * fullResAvailable to decide whether to try the full-size file first.
 */
using System.Collections.Generic;
using System.Windows.Media;

namespace iExplorer.Database_Parsing.Photos
{
    class IEClassicPhotosDatabase
    {
        public List<PodImageAlbum> albums = new List<PodImageAlbum>();
        public PodImageData[] imageData;
        public PhotoDatabaseFileType[] fileItems;
        public PodDeviceImageFormat imageFormat;

        public IEClassicPhotosDatabase()
        {
        }
    }

    class PodDeviceImageFormat
    {
        public uint largeCorrelationID;
        public PixelFormat largepixelFormat;
        public uint smallCorrelationID;
        public PixelFormat smallPixelFormat;

        public bool fullResAvailable;

        public bool fileNameAvailable;
        /// <summary>
        /// Nullable, so a missing ID can be told apart from an ID of zero.
        /// </summary>
        public uint? fileNameCorrID;

        public PodDeviceImageFormat()
        {
        }
    }

    class PhotoDatabaseFileType
    {
        public uint imageSize;
        public uint correlationID;

        public PhotoDatabaseFileType()
        {
        }
    }

    class PodImageAlbum
    {
        public string albumFileName; // if the image is of type DCIM, and not a standard podimage file,
        public string albumName;
        public uint[] trackIDs;
        public bool isDCIMAlbum;
        public List<PodImageData> imageList;

        public PodImageAlbum()
        {
        }
    }
}
