/*
 * Holds read-only metadata for one photo or video item, built from raw values passed to the
 * constructor. The constructor turns a uniform type identifier into a photo or video kind and a
 * raw orientation code into a rotation. The matching file system item is looked up by device path
 * only when FSIRef is first read, and is then cached.
 */
using System;

namespace iExplorer {

	internal class MPPhotoImageInfo {

		private const string UTI__PHOTO_JPEG = "public.jpeg";
		private const string UTI__PHOTO_PNG = "public.png";
		private const string UTI__MOV_VIDEO = "com.apple.quicktime-movie";
		private const string UTI__3GPP_VIDEO = "public.3gpp";

		private const int ZORIENTATION__CORRECT = 1;
		private const int ZORIENTATION__ROTATED_RIGHT = 8;
		private const int ZORIENTATION__ROTATED_LEFT = 6;
		private const int ZORIENTATION__UPSIDE_DOWN = 3;

		public readonly IEDeviceRootFSI _deviceRootFSI;

		public readonly long _infoID;
		public readonly int _height;
		public readonly int _width;
		public readonly DateTime _dateCreated;
		public readonly string _pathOnDevice;
		public readonly string _title;
		public readonly int _thumbIndex;
		public readonly MPPhotoType _photoType;
		public readonly MPPhotoOrientation _photoOrientation;

		/// <summary>
		/// Filled on first read of FSIRef; if the lookup returns null, the field stays null and the
		/// lookup is tried again on the next read.
		/// </summary>
		private IEFileSystemItem _fsiRef;
		public IEFileSystemItem FSIRef {
			get {
				if(_fsiRef == null) {
					_fsiRef = _deviceRootFSI.FSIMedia.GetChildWithPath(_pathOnDevice);
				}
				return _fsiRef;
			}
		}

		public MPPhotoImageInfo(IEDeviceRootFSI devRootFSI, long infoID, int height, int width, DateTime dateCreated, string pathOnDevice, string title, int thumbIndex, int rawOrientation, string uniformTypeIdentifier) {
			_deviceRootFSI = devRootFSI;
			_infoID = infoID;
			_height = height;
			_width = width;
			_dateCreated = dateCreated;
			_pathOnDevice = pathOnDevice;
			_title = title;
			_thumbIndex = thumbIndex;
			// Photo is set first, so a null or unmatched identifier such as "public.heic" leaves
			// the kind as Photo; only the two video identifiers change it to Video.
			_photoType = MPPhotoType.Photo;

			if(uniformTypeIdentifier == UTI__PHOTO_JPEG || uniformTypeIdentifier == UTI__PHOTO_PNG) {
				_photoType = MPPhotoType.Photo;
			} else if(uniformTypeIdentifier == UTI__MOV_VIDEO || uniformTypeIdentifier == UTI__3GPP_VIDEO) {
				_photoType = MPPhotoType.Video;
			}

			_photoOrientation = GetPhotoOrientation(rawOrientation);
		}

		/// <summary>
		/// The orientation codes map as follows: 1 gives 0 degrees, 8 gives 90, 3 gives 180 and 6
		/// gives 270. Any other value, such as 0 or 2, also gives 0 degrees.
		/// </summary>
		private MPPhotoOrientation GetPhotoOrientation(int fromOrientation) {
			switch(fromOrientation) {

				case ZORIENTATION__CORRECT:
					return MPPhotoOrientation.Degrees_0;

				case ZORIENTATION__ROTATED_RIGHT:
					return MPPhotoOrientation.Degrees_90;

				case ZORIENTATION__UPSIDE_DOWN:
					return MPPhotoOrientation.Degrees_180;

				case ZORIENTATION__ROTATED_LEFT:
					return MPPhotoOrientation.Degrees_270;

				default:
					// no matter what, just assume we are good to go, so we dont break anything
					// for devices we dont know
					return MPPhotoOrientation.Degrees_0;
			}
		}
	}

}
