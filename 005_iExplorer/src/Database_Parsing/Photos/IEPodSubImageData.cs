/*
 * Describes one stored version of a photo. For a thumbnail, it records where the bytes sit in a
 * device file, their size, the image dimensions and the padding. For a file-name entry, it holds
 * only a path string. The properties map the correlation ID to the pixel format and extra padding
 * that PodImageData uses when it turns the bytes into a bitmap.
 */
using System;
using System.Drawing.Imaging;

namespace iExplorer.Database_Parsing.Photos
{
    class IEPodSubImageData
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

        /// <summary>
        /// Marks the entry as a file-name type. PodImageData skips these entries when it picks a
        /// thumbnail, and reads them in originalFileName.
        /// </summary>
        public IEPodSubImageData(string fileNameStr)
        {
            _dataString = fileNameStr;
            isFileNameType = true;
        }

        /// <summary>
        /// A null string gives false. Otherwise the result is true when the lowercased string ends
        /// in "jpg", or when it contains "Full Resolution" with exactly that case.
        /// </summary>
        public bool isFullResolutionType()
        {
            if (_dataString == null)
                return false;

            return (_dataString.ToLower().EndsWith("jpg") | _dataString.Contains("Full Resolution"));
        }
        
        /// <summary>
        /// Returns bytes per pixel rather than pixels: 2 for the three 16-bit formats and 3 for
        /// 24bpp RGB. Any other format falls back to 2.
        /// </summary>
        public static int pixelsForPixelFormat(PixelFormat pf)
        {
            switch (pf) {
                case PixelFormat.Format16bppRgb555:
                case PixelFormat.Format16bppRgb565:
                case PixelFormat.Format16bppArgb1555:
                    return 2;
                case PixelFormat.Format24bppRgb:
                    return 3;
            }
            return 2;
        }

        public PixelFormat pixelFormatForCorrelationID
        {
            get {
                switch (this.correlationID) {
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
                    case 3008:
                    case 3011:
                    case 3034:
                    case 3113:
                    case 3143:
                    case 4032:
                        return PixelFormat.Format16bppArgb1555;
                }

                // Any correlation ID not listed above gets the same 16-bit RGB565 format as the
                // first group.
                return PixelFormat.Format16bppRgb565;
            }
        }

        /// <summary>
        /// Only IDs 3034, 3113 and 3143 get one extra row; every other ID gets 0. These are the
        /// same IDs that get extra horizontal padding.
        /// </summary>
        public uint verticalPaddingForCorrelationID {
            get {
                switch (this.correlationID) {
                    case 3034:
                    case 3113:
                    case 3143:
                        return 1;
                }

                return 0;
            }
        }

        public uint horizontalPaddingForCorrelationID {
            get {
                switch (this.correlationID) {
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
