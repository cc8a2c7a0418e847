using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Media;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Photos
{
    /// <summary>
    /// One picture in the classic database, stored as several sub-images of different sizes and
    /// formats plus optional file-name and full-resolution entries.
    /// </summary>
    class PodImageData
    {
        public readonly IEDeviceRootFSI _deviceRootFSI; 

        public uint idNum;
        public uint rating;
        public DateTime originalDate;
        public DateTime digitaizedDate;
        public uint sizeOfOriginal;

        public IEPodSubImageData[] subDatas;
        public int listviewIndex; // Only used in listviews and user entries to correctly order images.

        public string dcimFilePath;
        private string _cachedFilePath;

        public PodImageData(IEDeviceRootFSI devRootFSI)
        {
            _deviceRootFSI = devRootFSI;
        }

        public bool fullResIsDCIMType()
        {
            return (this.dcimFilePath != null);
        }

        public string fileSaveName()
        {
            //if this image data was DCIM type, then we can return the file name
            if (this.dcimFilePath != null) {
                return System.IO.Path.GetFileName(this.dcimFilePath);
            }
            
            //otherwise get the name that it would need to have if it was on the iPhone (and save the file as a jpeg)
            string newFileName = this.originalFileName();
            if (newFileName == null) {
                // With no stored file name, the name is built from the original date, e.g.
                // 2009-03-07, so several pictures taken the same day get the same base name.
                newFileName = this.originalDate.Year.ToString("0000") + "-" + this.originalDate.Month.ToString("00") + "-" + this.originalDate.Day.ToString("00");

            }

            return newFileName + ".jpg";
        }

        #region Main Image Data Getter Setter
        /// <summary>
        /// A correlation ID match with the database's large format wins outright. Otherwise the
        /// first full-resolution entry is returned, or else the sub-image with the largest
        /// imageSize.
        /// </summary>
        public IEPodSubImageData largestSubDataImg()
        {
            //Returns the image data that has been determined to be of the highest resolution.
            //This check first used the correlation ID, before dropping back onto a number of criteria to determine
            if (_deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase != null) {
                //first check to see if there is a correlationID match between what is in the db and what is the image data
                foreach (IEPodSubImageData subData in subDatas) {
                    // Throws if imageFormat is null while the database is present; subDatas must
                    // be non-null here and below.
                    if (subData.correlationID == _deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase.imageFormat.largeCorrelationID) {
                        return subData;
                    }
                }
            }
            

            //first look to see if there is a full resolution type in the array of sub datas
            IEPodSubImageData returnImageData = null;
            foreach (IEPodSubImageData subData in subDatas) {
                // Correlation ID 1019 and file-name entries are never picked by size.
                if ((subData.correlationID == 1019) || (subData.isFileNameType))
                    continue;

                if (subData.isFullResolutionType()) {
                    return subData;
                }
                //otherwise, just get the biggest of the small images
                if (returnImageData == null) {
                    returnImageData = subData;
                }
                else if (returnImageData.imageSize < subData.imageSize) {
                    returnImageData = subData;
                }
            }

            return returnImageData;
        }

        /// <summary>
        /// A correlation ID match with the database's small format wins. Otherwise file-name and
        /// full-resolution entries are skipped and the smallest imageSize is kept.
        /// </summary>
        public IEPodSubImageData smallestSubDataImg()
        {
            //Returns the image data that has been determined to be of the lowest resolution.
            //This check first used the correlation ID, before dropping back onto a number of criteria to determine
            if (_deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase != null) {
                //first check to see if there is a correlationID match between what is in the db and what is the image data
                foreach (IEPodSubImageData subData in subDatas) {
                    if (subData.correlationID == _deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase.imageFormat.smallCorrelationID) {
                        return subData;
                    }
                }
            }
            

            //skip file name and full resolution types in the array of sub datas
            IEPodSubImageData returnImageData = null;
            foreach (IEPodSubImageData subData in subDatas) {
                if (subData.isFileNameType || subData.isFullResolutionType())
                    continue;

                //otherwise, just get the smallest of the small images
                if (returnImageData == null) {
                    returnImageData = subData;
                }
                else if ((subData.correlationID != 4032) && (returnImageData.imageSize > subData.imageSize)) {
                    returnImageData = subData;
                }
            }

            return returnImageData;
        }

        public System.Drawing.Bitmap getImageForImageData(bool getLargeImage)
        {
            // A large request tries the full-resolution file first when the database says one
            // exists.
            if (getLargeImage && _deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase != null && _deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase.imageFormat.fullResAvailable) {
                System.Drawing.Bitmap fullResImage = getFullResolutionImage();
                if (fullResImage != null)
                    return fullResImage;
            }
            {

                IEPodSubImageData subImgData = null;
                if (getLargeImage) {
                    subImgData = this.largestSubDataImg();
                }
                else {
                    subImgData = this.smallestSubDataImg();
                }

                if (subImgData == null)
                    return null;


                uint thisImgHeight = subImgData.imageHeight;
                uint thisImgWidth = subImgData.imageWidth;

                // Correlation IDs 3034, 3113 and 3143 add one pixel of padding on each axis before
                // output size is computed, e.g. a 100x100 image decodes as 101x101.
                uint thisImgHPad = subImgData.horizontalPadding + subImgData.horizontalPaddingForCorrelationID;
                uint thisImgVPad = subImgData.verticalPadding + subImgData.horizontalPaddingForCorrelationID; ;

                uint thisImgHeightPad = thisImgHeight + thisImgVPad;
                uint thisImgWidthPad = thisImgWidth + thisImgHPad;

                uint toReadInBytes = subImgData.imageSize;

                //the files on the device use different file path characters
                string fixedFilePath = subImgData._dataString.Replace(":", "/");
                IEFileSystemItem fItm = (IEFileSystemItem)_deviceRootFSI.FSIMedia.GetChildWithPath(MPUtilities.CombineDevicePath("Photos", fixedFilePath));

                // Reads imageSize bytes starting at iThumbOffset in the Photos file named by
                // _dataString. fItm is not null-checked, so a missing file throws.
                byte[] data = fItm.ReadBytes(subImgData.iThumbOffset, (int)subImgData.imageSize);
                // A null result means the raw bytes could not be converted for this correlation
                // ID, and no bitmap is produced.
                data = MPYUVConverter.convertBytesIfNeeded(data, thisImgWidth, thisImgHeight, subImgData.correlationID);
                if (data == null) {
                    System.Console.WriteLine("YUVImage Conversion Error");
                    return null;
                }

                // Create a BitmapSource.
                System.Windows.Int32Rect bitmapRect = new System.Windows.Int32Rect(0, 0, MPYUVConverter.outputWidth(subImgData.correlationID, thisImgWidthPad), MPYUVConverter.outputHeight(subImgData.correlationID, thisImgHeightPad));

                int imgWidth = MPYUVConverter.outputWidth(subImgData.correlationID, thisImgWidthPad); ;
                int imgHeight = MPYUVConverter.outputHeight(subImgData.correlationID, thisImgHeightPad); ;
                System.Drawing.Imaging.PixelFormat pixFormat = subImgData.pixelFormatForCorrelationID;

                System.Drawing.Bitmap newBMP = new System.Drawing.Bitmap(imgWidth, imgHeight);

                System.Drawing.Rectangle rect = new System.Drawing.Rectangle(0, 0, newBMP.Width, newBMP.Height);
                // Pixels are written in the sub-image's format rather than the bitmap's default
                // format, so stride follows that format.
                System.Drawing.Imaging.BitmapData bmpData =
                    newBMP.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadWrite, pixFormat);

                // Get the address of the first line.
                IntPtr ptr = bmpData.Scan0;

                long bufferSize = (long)Math.Abs(bmpData.Stride) * bmpData.Height;
                // The copy is capped at the locked buffer size, so extra source bytes are dropped
                // and a short source leaves the remaining rows unset.
                int bytesToCopy = (int)Math.Min((long)data.Length, bufferSize);

                Marshal.Copy(data, 0, ptr, bytesToCopy);

                // Unlock the bits.
                newBMP.UnlockBits(bmpData);

                return newBMP;
            }
        }
        #endregion

        #region Full Resolution Getters
        /// <summary>
        /// Matches the first entry whose path names Full Resolution, has ID 4006, or ends in .jpg
        /// or .jpeg. Non-short-circuit | means _dataString must be non-null for every entry
        /// checked.
        /// </summary>
        private IEPodSubImageData fullResSubData {
            get {
                foreach (IEPodSubImageData subData in subDatas) {
                    if (subData._dataString.Contains("Full Resolution") | (subData.correlationID == 4006) | subData._dataString.ToLower().EndsWith(".jpg") | subData._dataString.ToLower().EndsWith(".jpeg"))
                        return subData;
                }

                return null;
            }
        }

        private IEFileSystemItem fullResFSI {
            //If there is a full res image tied to this image data, trace it back and export it..
            get {
                IEPodSubImageData fullResSubData = this.fullResSubData;
                if (fullResSubData != null) {
                    //divider different file path characters
                    string fixedFilePath = fullResSubData._dataString.Replace(":", "/");

                    // The path is tried as given first, then under Photos.
                    IEFileSystemItem fItm = (IEFileSystemItem)_deviceRootFSI.FSIMedia.GetChildWithPath(fixedFilePath);
                    if (fItm == null)
                        fItm = (IEFileSystemItem)_deviceRootFSI.FSIMedia.GetChildWithPath(MPUtilities.CombineDevicePath("Photos", fixedFilePath));

                    return fItm;
                }

                return null;
            }
        }

        /// <summary>
        /// Returns null when there is no full-resolution entry, no file at either path, or no
        /// cached local copy.
        /// </summary>
        private Bitmap getFullResolutionImage()
        {
            IEPodSubImageData fullResSubData = this.fullResSubData;
            if (fullResSubData == null)
                return null;
                
            //divider different file path characters
            string fixedFilePath = fullResSubData._dataString.Replace(":", "/");

            IEFileSystemItem fItm = (IEFileSystemItem)_deviceRootFSI.FSIMedia.GetChildWithPath(fixedFilePath);
            if (fItm == null)
                fItm = (IEFileSystemItem)_deviceRootFSI.FSIMedia.GetChildWithPath(MPUtilities.CombineDevicePath("Photos", fixedFilePath));

            if (fItm != null) {
                string cachedFilePath = fItm.CachedFilePath;
                if (cachedFilePath != null)
                    return new Bitmap(cachedFilePath);
            }

            return null;
        }

        private string getFullResolutionImageName(PodImageData thisImageData)
        {
            foreach (IEPodSubImageData subData in thisImageData.subDatas) {
                if (subData._dataString.Contains("Full Resolution")) {

                    IEFileSystemItem fItm = _deviceRootFSI.GetChildWithPath(subData._dataString.Replace(":", "/"));

                    if (fItm == null)
                        return null;

                    return fItm.CachedFilePath;
                }
            }
            return null;
        }
        #endregion

        /// <summary>
        /// The result is computed once and kept. When saving fails it stays null, so the next call
        /// tries again.
        /// </summary>
        public string getCachedFilePath()
        {
            if (_cachedFilePath == null) {
                //first check to see if this resource is a Full Resolution image, which already has a file path
                IEFileSystemItem fsiFullRes = this.fullResFSI;
                if (fsiFullRes != null) {
                    _cachedFilePath = fsiFullRes.CachedFilePath;
                }
                else { //otherwise we need to create one...

                    // The temp name may be numbered so that files from the same day or with the
                    // same name do not overwrite each other.
                    string tempFilePath = System.IO.Path.Combine(MPUtilities.TempDirectory, this.fileSaveName());
                    tempFilePath = MPUtilities.IncrementFilePathIfNeeded(tempFilePath);

                    System.Drawing.Bitmap imageToSave = this.getImageForImageData(true);
                    if (imageToSave != null) {
                        try {
                            // Bitmap.Save with only a path writes PNG data, even though the name
                            // ends in .jpg.
                            imageToSave.Save(tempFilePath);
                            _cachedFilePath = tempFilePath;
                        }
                        catch (Exception exc) {
                            System.Console.WriteLine(exc.ToString());
                        }
                    }
                }
            }
            return _cachedFilePath;
        }

        public string originalFileName()
        {
            // Only the file-name part of the first file-name entry is returned; the directory part
            // is dropped.
            foreach (IEPodSubImageData subData in this.subDatas) {
                if ((subData.isFileNameType) && (subData._dataString != null)) {
                    return System.IO.Path.GetFileName(subData._dataString);
                }
            }

            return null;
        }

        public bool containsFileName()
        {
            foreach (IEPodSubImageData subData in this.subDatas) {
                if (subData.isFileNameType) {
                    return true;
                }
            }
            return false;
        }

        public uint? correlationIDOfFileName()
        {
            foreach (IEPodSubImageData subData in this.subDatas) {
                if (subData.isFileNameType) {
                    return subData.correlationID;
                }
            }

            return null;
        }

        private bool fullResAvailable()
        {
            return _deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase.imageFormat.fullResAvailable;
        }
    }
}
