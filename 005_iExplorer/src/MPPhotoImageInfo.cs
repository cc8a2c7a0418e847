/*
 * Describes one photo or video asset row and finds its file and thumbnail on the device on demand.
 * The constructor stores the row values. It classifies the item as Photo or Video from its uniform
 * type identifier and converts the raw orientation code into an MPPhotoOrientation. FSIRef and
 * ThumbnailFSIRef each look up their file under the device media root on first access. They
 * remember the result even when it is null, so a failed lookup is not repeated.
 */
using System;

namespace iExplorer
{
	/// <summary>
	/// Represents photos from 'ZGENERICASSET' rows in Photos.sqlite
	/// </summary>
	public class MPPhotoImageInfo
	{
		public readonly IEDeviceRootFSI _deviceRootFSI;
		public readonly long _infoID;
		public readonly int _height;
		public readonly int _width;
		public readonly DateTime _dateCreated;
		public readonly string _pathOnDevice;
		public readonly string _title;
		public readonly int _thumbIndex;
		/// <summary>
		/// When null, ThumbnailFSIRef builds no path and stays null.
		/// </summary>
		public string ThumbnailFormat { get; }
		public readonly MPPhotoType _photoType;
		public readonly MPPhotoOrientation _photoOrientation;

		/// <summary>
		/// Filled in by the parser after construction when the asset's UUID matches a cloud record.
		/// </summary>
		public string OriginalFileName { get; set; }
		public bool IsCloudAsset { get; set; }

		#region Constants

		private const string UTI__PHOTO_JPEG = "public.jpeg";
		private const string UTI__PHOTO_PNG = "public.png";
		private const string UTI__MOV_VIDEO = "com.apple.quicktime-movie";
		private const string UTI__3GPP_VIDEO = "public.3gpp";

		// Values from Photos.sqlite
		private const int ZORIENTATION__CORRECT = 1;
		private const int ZORIENTATION__ROTATED_RIGHT = 8;
		private const int ZORIENTATION__ROTATED_LEFT = 6;
		private const int ZORIENTATION__UPSIDE_DOWN = 3;

		#endregion

		public MPPhotoImageInfo(IEDeviceRootFSI devRootFSI, long infoID, int height, int width, DateTime dateCreated, string pathOnDevice,
														string title, int thumbIndex, int rawOrientation, string uniformTypeIdentifier, string thumbnailFormat)
		{
			_deviceRootFSI = devRootFSI;
			_infoID = infoID;
			_height = height;
			_width = width;
			_dateCreated = dateCreated;
			_pathOnDevice = pathOnDevice;
			_title = title;
			_thumbIndex = thumbIndex;
			ThumbnailFormat = thumbnailFormat;
			// Photo is the default, so an identifier in neither list is also treated as a photo.
			_photoType = MPPhotoType.Photo;

			if (uniformTypeIdentifier.In(UTI__PHOTO_JPEG, UTI__PHOTO_PNG))
			{
				_photoType = MPPhotoType.Photo;
			}
			else if (uniformTypeIdentifier.In(UTI__MOV_VIDEO, UTI__3GPP_VIDEO))
			{
				_photoType = MPPhotoType.Video;
			}

			_photoOrientation = GetPhotoOrientation(rawOrientation);
		}

		#region Methods

		/// <summary>
		/// Converts the database orientation code to degrees, e.g. 8 gives Degrees_90 and 3 gives
		/// Degrees_180. Any code not listed falls back to Degrees_0.
		/// </summary>
		private MPPhotoOrientation GetPhotoOrientation(int fromOrientation)
		{
			switch (fromOrientation)
			{
				case ZORIENTATION__CORRECT:
					return MPPhotoOrientation.Degrees_0;

				case ZORIENTATION__ROTATED_RIGHT:
					return MPPhotoOrientation.Degrees_90;

				case ZORIENTATION__UPSIDE_DOWN:
					return MPPhotoOrientation.Degrees_180;

				case ZORIENTATION__ROTATED_LEFT:
					return MPPhotoOrientation.Degrees_270;

				default:
					return MPPhotoOrientation.Degrees_0;
			}
		}

		#endregion

		#region Helpers

		private FileSystemItem _fsiRef = null;
		/// <summary>
		/// A separate flag is needed because null is a valid lookup result; it marks that the
		/// lookup has already run.
		/// </summary>
		private bool _fsiRefLoaded = false;
		public FileSystemItem FSIRef
		{
			get
			{
				if (!_fsiRefLoaded)
				{
					_fsiRef = _deviceRootFSI.FSIMedia.ChildWithPath(_pathOnDevice);
					_fsiRefLoaded = true;
				}
				return _fsiRef;
			}
		}

		private FileSystemItem _thumbnailFSIRef = null;
		private bool _thumbnailFSIRefLoaded = false;
		public FileSystemItem ThumbnailFSIRef
		{
			get
			{
				if (!_thumbnailFSIRefLoaded)
				{
					if (ThumbnailFormat != null)
					{
						// path = '/dirPath/Thumbnails/V2/DCIM/###AAPLE/IMG_0001.JPG/format_name.JPG';
						string constructedThumbsPath = $"/PhotoData/Thumbnails/V2/{_pathOnDevice}/{ThumbnailFormat}.JPG";
						_thumbnailFSIRef = _deviceRootFSI.FSIMedia.ChildWithPath(constructedThumbsPath);
					}
					_thumbnailFSIRefLoaded = true;
				}
				return _thumbnailFSIRef;
			}
		}

		#endregion
	}
}
