/*
 * Represents one parsed photo and its sub-image entries, and turns them into bitmaps or a local
 * file. The sub-image pickers first look for the correlation IDs recorded in the stored database's
 * image format, and otherwise choose by size and type. getImageForImageData either loads a
 * full-resolution file, or reads a thumbnail's raw bytes from its device file at the recorded
 * offset, converts them through MPYUVConverter and copies them into a Bitmap. getCachedFilePath
 * memoizes a local path: it prefers the full-resolution file on the device, and otherwise saves a
 * rendered bitmap to the temp directory. IEPodSubImageData holds one entry and maps its
 * correlation ID to a pixel format and extra padding.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Photos
{
    public class PodImageData
    {
        /// <summary>
        /// Device root used to reach the media tree and the stored photo database.
        /// </summary>
        public readonly IEDeviceRootFSI _deviceRootFSI;
        public uint idNum;
        public uint rating;
        public DateTime originalDate;
        public DateTime digitaizedDate;
        public uint sizeOfOriginal;
        /// <summary>
        /// Entries from the image record, both thumbnails and file-name strings. The search methods
        /// iterate it directly, so it must be set before any of them run.
        /// </summary>
        public IEPodSubImageData[] subDatas;
        public int listviewIndex;

        /// <summary>
        /// When set, fileSaveName uses its file name and fullResIsDCIMType returns true.
        /// </summary>
        public string dcimFilePath;

        public PodImageData(IEDeviceRootFSI devRootFSI)
        {
            _deviceRootFSI = devRootFSI;
        }

        public bool fullResIsDCIMType()
        {
            return dcimFilePath != null;
        }

        /// <summary>
        /// Chooses a name in this order: the DCIM file's name; the original file name plus .jpg; or
        /// the original date as a four-digit year, two-digit month and two-digit day joined by
        /// hyphens, plus .jpg.
        /// </summary>
        public string fileSaveName()
        {
            if (dcimFilePath != null)
            {
                return Path.GetFileName(dcimFilePath);
            }
            var origFileName = originalFileName();

            if (origFileName == null) origFileName = this.originalDate.Year.ToString("0000") + "-" + this.originalDate.Month.ToString("00") + "-" + this.originalDate.Day.ToString("00");

            return (origFileName) + ".jpg";
        }

        /// <summary>
        /// Returns the last path component of the first file-name entry that has a string, or null
        /// if none has one.
        /// </summary>
        public string originalFileName()
        {
            foreach (var subData in this.subDatas)
            {
                if (subData.isFileNameType & (subData._dataString != null))
                {
                    return Path.GetFileName(subData._dataString);
                }
            }
            return null;
        }

        public bool containsFileName()
        {
            foreach (var subData in this.subDatas)
            {
                if (subData.isFileNameType)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns the correlation ID of the first file-name entry, or null when there is none.
        /// </summary>
        public uint? correlationIDOfFileName()
        {
            foreach (var subData in this.subDatas)
            {
                if (subData.isFileNameType)
                {
                    return subData.correlationID;
                }
            }
            return null;
        }

        /// <summary>
        /// When a database is stored, returns the entry whose ID matches its recorded large ID.
        /// Otherwise, or with no match, the search skips ID 1019 and file-name entries and returns
        /// the first full-resolution entry at once. Failing that, it keeps the entry with the
        /// greatest imageSize: for sizes 100, 300 and 200 it picks 300, and ties keep the earlier
        /// entry. Returns null if nothing qualifies.
        /// </summary>
        public IEPodSubImageData largestSubDataImg()
        {
            if (this._deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase != null)
            {
                foreach (var subData in this.subDatas)
                {
                    if (subData.correlationID == this._deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase.imageFormat.largeCorrelationID)
                    {
                        return subData;
                    }
                }
            }

            IEPodSubImageData imageSubData = null;
            foreach (var subData in this.subDatas)
            {
                if (subData.correlationID != 1019 && (subData.isFileNameType != true))
                {
                    if (subData.isFullResolutionType())
                    {
                        return subData;
                    }

                    if (imageSubData == null)
                    {
                        imageSubData = subData;
                    }
                    else if (imageSubData.imageSize < subData.imageSize)
                    {
                        imageSubData = subData;
                    }
                }
            }
            return imageSubData;
        }

        /// <summary>
        /// Matches the stored small ID first. The fallback ignores file-name and full-resolution
        /// entries. The first remaining entry is taken whatever its ID, and later entries replace
        /// it only when smaller and not ID 4032; for sizes 500, 200 (ID 4032) and 150 it picks 150.
        /// </summary>
        public IEPodSubImageData smallestSubDataImg()
        {
            if (this._deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase != null)
            {
                foreach (var subData in this.subDatas)
                {
                    if (subData.correlationID == this._deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase.imageFormat.smallCorrelationID)
                    {
                        return subData;
                    }
                }
            }

            IEPodSubImageData imageSubData = null;
            foreach (var subData in this.subDatas)
            {
                if (!(subData.isFileNameType | subData.isFullResolutionType()))
                {
                    if ((imageSubData == null))
                    {
                        imageSubData = subData;
                    }
                    else if ((subData.correlationID != 4032) && (imageSubData.imageSize > subData.imageSize))
                    {
                        imageSubData = subData;
                    }
                }
            }
            return imageSubData;
        }

        /// <summary>
        /// Full resolution is tried only for large requests when the stored format says it is
        /// available; a null result there falls through to the thumbnail path.
        /// </summary>
        public Bitmap getImageForImageData(bool getLargeImage)
        {
            if (getLargeImage && this._deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase != null && this._deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase.imageFormat.fullResAvailable)
            {
                var fullResImage = this.getFullResolutionImage();
                if (fullResImage != null) return fullResImage;
            }

            IEPodSubImageData subImgData = null;
            if (getLargeImage)
            {
                subImgData = this.largestSubDataImg();
            }
            else
            {
                subImgData = this.smallestSubDataImg();
            }

            if (subImgData == null)
            {
                return null;
            }

            var thumbHeight = subImgData.imageHeight;
            var thumbWidth = subImgData.imageWidth;
            // The drawn size adds the stored padding plus the ID-specific extra padding to the
            // image dimensions.
            var thumbHorPadding = subImgData.horizontalPadding + subImgData.horizontalPaddingForCorrelationID;
            var thumbVerPadding = subImgData.verticalPadding + subImgData.horizontalPaddingForCorrelationID;
            var imageSize = subImgData.imageSize;

            // Stored paths use colons as separators, so a:b becomes a/b before it is resolved
            // under Photos.
            var path = subImgData._dataString.Replace(":", "/");

            // Reads imageSize bytes starting at iThumbOffset in that file.
            byte[] imageBytes = _deviceRootFSI.FSIMedia.ChildWithPath("Photos".UriCombine(path)).ReadBytes(subImgData.iThumbOffset, (int)imageSize);

            // Returns null when conversion fails, which is reported below.
            imageBytes = MPYUVConverter.convertBytesIfNeeded(imageBytes, thumbWidth, thumbHeight, subImgData.correlationID);

            if (imageBytes == null)
            {
                Console.WriteLine("YUVImage Conversion Error");
                return null;
            }

            int Width = (int)(MPYUVConverter.outputWidth(subImgData.correlationID, thumbWidth + thumbHorPadding));
            int Height = (int)(MPYUVConverter.outputHeight(subImgData.correlationID, thumbHeight + thumbVerPadding));

            PixelFormat pixelFormat = subImgData.pixelFormatForCorrelationID;


            // The bitmap is created in its default format, but LockBits exposes the buffer in the
            // ID's pixel format, so the raw bytes are read as that layout.
            Bitmap bitmap = new Bitmap(Width, Height);

            Rectangle rectangle = new Rectangle(0, 0, Width, Height);

            BitmapData mapped = bitmap.LockBits(rectangle, ImageLockMode.ReadWrite, pixelFormat);

            // Copies no more than the locked buffer holds or the data provides. For example, 100
            // pixels at 16 bits each give a 200-byte stride; with height 80 the buffer is 16000
            // bytes, so 20000 input bytes are cut to 16000.
            long bufferLength = (long)Math.Abs(mapped.Stride) * Height;
            int copyLength = (int)Math.Min(imageBytes.Length, bufferLength);

            System.Runtime.InteropServices.Marshal.Copy(imageBytes, 0, mapped.Scan0, copyLength);

            // Unlocking commits the copied pixels to the bitmap.
            bitmap.UnlockBits(mapped);

            return bitmap;
        }

        /// <summary>
        /// The first entry whose string contains Full Resolution, has ID 4006, or ends in .jpg or
        /// .jpeg ignoring case. The checks call methods on each entry's _dataString until one
        /// matches, so those entries need a non-null string.
        /// </summary>
        private IEPodSubImageData fullResSubData
        {
            get
            {
                foreach (var subData in this.subDatas)
                {
                    if ((subData._dataString.Contains("Full Resolution") | subData.correlationID == 4006) | subData._dataString.ToLower().EndsWith(".jpg") | subData._dataString.ToLower().EndsWith(".jpeg"))
                    {
                        return subData;
                    }
                }
                return null;
            }
        }

        /// <summary>
        /// Resolves the full-resolution entry's path first as given under the media root, then
        /// under Photos. Null when there is no such entry or neither lookup finds it.
        /// </summary>
        FileSystemItem fullResFSI {
            get {
            IEPodSubImageData imageSubData = this.fullResSubData;
            if (imageSubData != null)
            {
                    string path = imageSubData._dataString.Replace(":", "/");
                    FileSystemItem fsi =  _deviceRootFSI.FSIMedia.ChildWithPath(path);
                    if (fsi == null) fsi = _deviceRootFSI.FSIMedia.ChildWithPath("Photos".UriCombine( path) );


                    return fsi;
            }
            return null;
                    }
        }

        /// <summary>
        /// Uses the same lookup as fullResFSI and loads the Bitmap from the item's CachedFilePath;
        /// a missing item or a null path gives null.
        /// </summary>
        private Bitmap getFullResolutionImage()
        {


                IEPodSubImageData imageSubData = this.fullResSubData;
            if (imageSubData != null)
            {
                string path = imageSubData._dataString.Replace(":", "/");
                FileSystemItem fsi = _deviceRootFSI.FSIMedia.ChildWithPath(path);
                if (fsi == null) fsi = _deviceRootFSI.FSIMedia.ChildWithPath("Photos".UriCombine(path));


                if(fsi != null)
                {
                   var localPath = fsi.CachedFilePath;
                    if (localPath != null)
                    {
                        return new Bitmap(localPath);
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Resolves the first Full Resolution entry from the device root rather than the media
        /// tree. If that lookup fails, the loop stops and null is returned.
        /// </summary>
        private string getFullResolutionImageName(PodImageData thisImageData)
        {
            foreach (var subData in thisImageData.subDatas)
            {
                if (subData._dataString.Contains("Full Resolution"))
                {
                    var fsi = _deviceRootFSI.ChildWithPath(subData._dataString.Replace(":", "/"));
                    if( fsi == null)
               {
                        break;
               }

                    return fsi.CachedFilePath;
                }
            }
            return null;
        }

        /// <summary>
        /// Memo for getCachedFilePath. It stays null after a failed attempt, so the next call tries
        /// again.
        /// </summary>
        string _cachedFilePath = null;
        public string getCachedFilePath()
        {
            if (_cachedFilePath == null)
            {
                // The full-resolution file's cached path is used when that item exists. Otherwise
                // the large image is rendered and saved in the temp directory under fileSaveName,
                // with the path incremented if needed. A failed save is logged and leaves the memo
                // null.
                var fsi = fullResFSI;
                if (fsi != null)
                {
                    _cachedFilePath = fsi.CachedFilePath;
                }
                else
                {
                    var filePath = System.IO.Path.Combine(MPUtilities.TempDirectory, this.fileSaveName());
                    filePath = MPUtilities.IncrementFilePathIfNeeded(filePath);
                    
                    var bitmap = this.getImageForImageData(true);
                    if (bitmap != null)
                    {
                        try
                        {
                            bitmap.Save(filePath);
                            _cachedFilePath = filePath;
                        }
                        catch (Exception e)
                        {
                            System.Console.WriteLine(e.ToString());
                        }
                    }
                }
            }

            return _cachedFilePath;
        }

        /// <summary>
        /// Reads the flag from the stored database's image format.
        /// </summary>
        private bool fullResAvailable()
        {
            return this._deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase.imageFormat.fullResAvailable;
        }
    }

    /// <summary>
    /// One sub-image entry: either a thumbnail with location, size and dimensions, or a file-name
    /// string when built from a string.
    /// </summary>
    public class IEPodSubImageData
    {
        public bool isFileNameType;
        public uint correlationID;
        public uint iThumbOffset;
        public uint imageSize;
        public uint verticalPadding;
        public uint horizontalPadding;
        public uint imageHeight;
        public uint imageWidth;
        public uint imageSize2;
        public string _dataString;

        public IEPodSubImageData()
        {

        }

        public IEPodSubImageData(string fileNameStr)
        {
            this._dataString = fileNameStr;
            this.isFileNameType = true;
        }

        /// <summary>
        /// True when the string ends in jpg ignoring case or contains Full Resolution; false for a
        /// null string. Unlike fullResSubData, it does not check ID 4006 or .jpeg.
        /// </summary>
        public bool isFullResolutionType()
        {
            if (this._dataString == null)
            {
                return false;
            }
            return this._dataString.ToLower().EndsWith("jpg") | this._dataString.Contains("Full Resolution");
        }

        /// <summary>
        /// Returns 2 for the two 16-bit RGB formats, 3 for 24-bit RGB, and 2 for any other format,
        /// including 16-bit ARGB.
        /// </summary>
        static public int pixelsForPixelFormat(PixelFormat pf)
        {
            switch (pf)
            {
                case PixelFormat.Format16bppRgb555:
                case PixelFormat.Format16bppRgb565:
                    return 2;

                case PixelFormat.Format24bppRgb:
                    return 3;
            }

            return 2;
        }

        /// <summary>
        /// Pixel layout that getImageForImageData uses when locking the bitmap; IDs not listed fall
        /// back to 16-bit RGB 565.
        /// </summary>
        public PixelFormat pixelFormatForCorrelationID
        {
            get
            {
                switch (this.correlationID)
                {
                    case 1009:
                    case 1015:
                    case 1036:
                    case 1066:
                    case 1092:
                    case 1093:
                        return PixelFormat.Format16bppRgb565;
                    case 1019:
                    case 1020:
                    case 1067:
                        return PixelFormat.Format24bppRgb;
                    case 3004:
                    case 3011:
                    case 3034:
                    case 3113:
                    case 3143:
                    case 4032:
                        return PixelFormat.Format16bppArgb1555;
                    case 3008:
                        return PixelFormat.Format16bppArgb1555;
                }

                return PixelFormat.Format16bppRgb565;
            }
        }

        /// <summary>
        /// Returns 1 for the three listed IDs and 0 for all others.
        /// </summary>
        public uint verticalPaddingForCorrelationID
        {
            get
            {
                var cID = this.correlationID;
                switch (cID)
                {
                    case 3034:
                    case 3113:
                    case 3143:
                        return 1;
                }
                return 0;
            }
        }

        /// <summary>
        /// Extra padding that getImageForImageData adds: 1 for the same three IDs, otherwise 0.
        /// </summary>
        public uint horizontalPaddingForCorrelationID
        {
            get
            {
                var cID = this.correlationID;
                switch (cID)
                {
                    case 3034:
                    case 3113:
                    case 3143:
                        return 1;
                }
                return 0;
            }
        }


    }
}
