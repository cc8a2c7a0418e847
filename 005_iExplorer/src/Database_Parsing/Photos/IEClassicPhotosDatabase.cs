/*
 * Plain containers, with public fields and no logic, for a parsed photo database: albums,
 * per-image data, file entries pairing a correlation ID with an image size, and the device's large
 * and small image formats.
 */
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.Windows.Media;

namespace iExplorer.Database_Parsing.Photos
{
	public class IEClassicPhotosDatabase
	{
		/// <summary>
		/// Starts as an empty list, while the three fields below start as null until they are
		/// assigned.
		/// </summary>
		public List<PodImageAlbum> albums = new List<PodImageAlbum>();
		public PodImageData[] imageData;
		public PhotoDatabaseFileType[] fileItems;
		public PodDeviceImageFormat imageFormat;
	}

	public class PodDeviceImageFormat
	{
		public uint largeCorrelationID;
		public System.Windows.Media.PixelFormat largepixelFormat;
		public uint smallCorrelationID;
		public System.Windows.Media.PixelFormat smallPixelFormat;
		public bool fullResAvailable;
		public bool fileNameAvailable;
		/// <summary>
		/// Nullable, unlike the two correlation IDs above, so null can mean no ID is set rather
		/// than zero.
		/// </summary>
		public uint? fileNameCorrID;
	}

	public class PhotoDatabaseFileType
	{
		public uint correlationID;
		public uint imageSize;
	}

	public class PodImageAlbum
	{
		public string albumFileName;
		public string albumName;
		public uint[] trackIDs;
		public bool isDCIMAlbum;
		public List<PodImageData> imageList;
	}
}
