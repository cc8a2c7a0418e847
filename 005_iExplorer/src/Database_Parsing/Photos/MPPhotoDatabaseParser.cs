/*
 * Reads a binary photo database from the device into an IEClassicPhotosDatabase and stores it on
 * the device's DeviceDatabaseManager. StartParsing caches the database file locally. Parse opens
 * that copy and keeps one BinaryReader in _br. StartReadingDatabase then walks the top-level
 * header's child sections and hands each, by type, to the list readers for images, albums and file
 * entries. Every read method consumes its record strictly in file order from the shared reader,
 * then skips the rest of the header by its declared length, so each must leave the stream exactly
 * at the next record. Nested string and thumbnail records come through readMHOD, which wraps
 * either kind in a PhotoDbMhodData.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace iExplorer.Database_Parsing.Photos
{
    public class MPPhotoDatabaseParser
    {
        /// <summary>
        /// Device root whose media tree supplies the database file and which receives the parsed
        /// result.
        /// </summary>
        readonly IEDeviceRootFSI _deviceRootFSI;
        /// <summary>
        /// Shared reader over the open database stream. Parse sets it and every read method uses
        /// it, so they can only run inside Parse's using block.
        /// </summary>
        private System.IO.BinaryReader _br;
        /// <summary>
        /// Local path of the cached database copy; StartParsing sets it before Parse opens it.
        /// </summary>
        private string _databaseLocalPath;

        public MPPhotoDatabaseParser(IEDeviceRootFSI devRootFSI)
        {
            _deviceRootFSI = devRootFSI;
        }


        /// <summary>
        /// Returns false when the database item is missing from the media tree or has no cached
        /// path after caching; otherwise returns Parse's result.
        /// </summary>
        public bool StartParsing()
        {
            var fsi = _deviceRootFSI.FSIMedia.ChildWithPath("Photos/Photo Database");
            if (fsi != null)
            {
                // Blocks until the file is cached locally, because Parse reads the cached copy
                // rather than the device.
                fsi.CacheFile().Wait();
                var tempPath = fsi.CachedFilePath;
                if (tempPath != null) { 

                    _databaseLocalPath = tempPath;

                    return this.Parse();
                }
            }
            return false;
        }

        /// <summary>
        /// Returns true once the whole database has been read and stored. Any exception, including
        /// one rethrown by StartReadingDatabase, is logged and turned into false.
        /// </summary>
        private bool Parse()
        {
            try
            {
                using (FileStream fileStream = new FileStream(_databaseLocalPath, FileMode.Open))
                {
                    // The FileStream is disposed when the using block ends, so _br is only usable
                    // while StartReadingDatabase runs.
                    this._br = new BinaryReader(fileStream, new UTF8Encoding());
                    StartReadingDatabase();
                }

                return true;

            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return false;
            }
        }

        /// <summary>
        /// Child sections are read in file order. Types 1, 2 and 3 fill the image list, album list
        /// and file list; other types leave those fields untouched.
        /// </summary>
        private void StartReadingDatabase()
        {
            try
            {
                IEClassicPhotosDatabase cpd = new IEClassicPhotosDatabase();
                uint numberOfSDElements = this.readMHFD();
                for (int numberOfSD = 0; numberOfSD < numberOfSDElements; numberOfSD++)
                {
                    uint sdType = this.readMHSD();
                    switch (sdType)
                    {
                        case 1u:
                            cpd.imageData = this.readMHLI();
                            break;

                        case 2u:
                            cpd.albums = this.readMHLA();
                            break;

                        case 3u:
                            cpd.fileItems = this.readMHLF();
                            break;

                        default:
                            break;

                    }
                }


                // The format is derived before the new database is stored on the manager. The
                // sub-image lookups inside it therefore use their own fallback search, unless an
                // earlier database is already stored there.
                cpd.imageFormat = this.GetPodImageFormat(cpd);

                this._deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase = cpd;

            }
            catch (Exception e)
            {
                // Logged here and rethrown so that Parse reports failure.
                Console.WriteLine(e.ToString());
                throw;
            }
        }


        /// <summary>
        /// Reads the file header and returns its count of child sections. An empty file yields 0,
        /// so no sections are read and the stored database has no image data.
        /// </summary>
        private uint readMHFD()
        {

            if (_br.BaseStream.Length == 0)
            {
                return 0;
            }

            var mhfd = _br.ReadChars(4);
            var headerLen = _br.ReadUInt32();
            var unk0 = _br.ReadUInt32();
            var unk1 = _br.ReadUInt32();
            var unk2 = _br.ReadUInt32();
            var numSD = _br.ReadUInt32();
            var unk3 = _br.ReadUInt32();
            var unk4 = _br.ReadUInt32();
            // The fields above take 32 bytes, and the rest of the declared header length is
            // skipped; for example, a header length of 132 skips 100 bytes.
            _br.ReadBytes((int)headerLen - 32);

            return numSD;
        }

        /// <summary>
        /// Reads a section header and returns its type. The fields read take 16 bytes and the
        /// remainder of the header is skipped, which leaves the stream at the section's list
        /// record.
        /// </summary>
        private uint readMHSD()
        {
            var mhsd = _br.ReadChars(4);
            var headerLen = _br.ReadUInt32();
            var unk0 = _br.ReadUInt32();
            var mhsdType = _br.ReadUInt32();
            _br.ReadBytes((int)headerLen - 16);
            return mhsdType;
        }

        /// <summary>
        /// Reads the image list header (12 bytes of fields) and then exactly the declared number of
        /// image records, in order.
        /// </summary>
        private PodImageData[] readMHLI()
        {

            var mhli = _br.ReadChars(4);
            var headerLen = _br.ReadUInt32();
            var numImages = _br.ReadUInt32();

            _br.ReadBytes((int)headerLen - 12);

            PodImageData[] images = new PodImageData[numImages];

            for (int picNum = 0; picNum < numImages; picNum++)
            {
                images[picNum] = this.readMHII();
            }
            return images;
        }

        /// <summary>
        /// Reads one image record. The fixed fields fill PodImageData, the rest of the header is
        /// skipped, and then numChildren nested records are read as sub-image entries.
        /// </summary>
        private PodImageData readMHII()
        {
            PodImageData image = new PodImageData(_deviceRootFSI);

            var mhii = _br.ReadChars(4);
            var headerLen = _br.ReadUInt32();
            var totalLength = _br.ReadUInt32();
            var numChildren = _br.ReadUInt32();
            image.idNum = _br.ReadUInt32();
            var dbid = _br.ReadUInt64();
            var imgType = _br.ReadUInt32();
            image.rating = _br.ReadUInt32();
            var unk1 = _br.ReadUInt32();
            // Both dates are unsigned second counts added to a fixed base date, so a stored 0
            // gives the base date itself.
            image.originalDate = new DateTime(1904, 1, 1, 0, 0, 0, 0).AddSeconds(this._br.ReadUInt32());
            image.digitaizedDate = new DateTime(1904, 1, 1).AddSeconds(this._br.ReadUInt32());
            image.sizeOfOriginal = this._br.ReadUInt32();

            // The fields read so far take 0x34 (52) bytes.
            _br.ReadBytes((int)headerLen - 0x34);

            List<IEPodSubImageData> subImageArrList = new List<IEPodSubImageData>();

            for (int childNumber = 0; childNumber < numChildren; childNumber++)
            {

                // readMHOD returns null for records it only skips, and those add no entry.
                var mhodData = readMHOD();

                if (mhodData != null)
                {
                    dynamic subImgMHODData = mhodData.podSubImgData;
                    // String children become file-name entries; thumbnail children keep the
                    // IEPodSubImageData parsed from their nested record.
                    if (mhodData.mhodTypeIsStringData) subImgMHODData = new IEPodSubImageData(mhodData.strVal);

                    subImageArrList.Add(subImgMHODData);
                }
            }

            image.subDatas = subImageArrList.ToArray();

            return image;
        }

        /// <summary>
        /// Reads an album child record as a UTF-8 string and returns that string after skipping the
        /// padding bytes the header declares.
        /// </summary>
        private string readAlbumNameMHOD()
        {

            var mhod = _br.ReadChars(4);
            uint headerLength = this._br.ReadUInt32();
            uint totalLength = this._br.ReadUInt32();

            ushort mhodType = this._br.ReadUInt16();//mhodClass
            var reserve1 = this._br.ReadByte();
            byte paddingLength = this._br.ReadByte();


            // 16 bytes of header fields have been read; the remainder is skipped.
            this._br.ReadBytes((int)headerLength - 16);

            var stringLen = _br.ReadUInt32();
            var unk4 = _br.ReadUInt32();
            var mhodPosition = _br.ReadUInt32();

            string returnVal = readUTF8MHODstring((int)stringLen);
            _br.ReadBytes(paddingLength);
            return returnVal;
        }

        /// <summary>
        /// Reads one nested record and branches on its type. Types 2 and 5 wrap a thumbnail record
        /// and type 1 holds a UTF-8 string. Type 6 is skipped whole and returns null, and any other
        /// type is read as a UTF-16 string.
        /// </summary>
        PhotoDbMhodData readMHOD()
        {
            PhotoDbMhodData photoDbMhodData = null;
            var mhod = _br.ReadChars(4);
            uint headerLength = this._br.ReadUInt32();
            uint totalLength = this._br.ReadUInt32();

            ushort mhodType = this._br.ReadUInt16();
            var reserve1 = this._br.ReadByte();
            byte paddingLength = this._br.ReadByte();

            _br.ReadBytes((int)headerLength - 16);

            switch (mhodType)
            {
                case 2:
                case 5:
                    var mhni = readMHNI();
                    photoDbMhodData = new PhotoDbMhodData(mhni);

                    // After the body, paddingLength bytes from the header are skipped so the
                    // stream reaches the next record.
                    _br.ReadBytes(paddingLength);

                    break;

                case 1:
                    var stringLen = _br.ReadUInt32();
                    var unk4 = _br.ReadUInt32();
                    var mhodPosition = _br.ReadUInt32();

                    string str = readUTF8MHODstring((int)stringLen);

                    photoDbMhodData = new PhotoDbMhodData(str);

                    _br.ReadBytes(paddingLength);

                    break;

                case 6:
                    // Skips the whole body as total length minus header length; no object is
                    // returned for this type.
                    _br.ReadBytes((int)(totalLength - headerLength));
                    break;

                default:
                    // Other types use the same length-prefixed layout as type 1 but are decoded as
                    // UTF-16 instead of UTF-8.
                    var strLength = _br.ReadUInt32();
                    var u22_1 = _br.ReadUInt32();
                    var mhodPosition2 = _br.ReadUInt32();

                    string mhodString = readMHODstring((int)strLength);

                    photoDbMhodData = new PhotoDbMhodData(mhodString);

                    _br.ReadBytes(paddingLength);
                    break;
            }

            return photoDbMhodData;
        }


        /// <summary>
        /// Reads a thumbnail record: the offset, byte size, padding and dimensions of one stored
        /// image. It then reads a required nested string record, whose text becomes _dataString,
        /// the location of the file holding the pixels.
        /// </summary>
        private IEPodSubImageData readMHNI()
        {
            IEPodSubImageData imgDataObj = new IEPodSubImageData();

            var mhni = _br.ReadChars(4);
            var headerLength = _br.ReadUInt32();
            var unk1 = _br.ReadUInt32();
            var unk2 = _br.ReadUInt32();
            imgDataObj.correlationID = _br.ReadUInt32();
            imgDataObj.iThumbOffset = _br.ReadUInt32();
            imgDataObj.imageSize = _br.ReadUInt32();
            imgDataObj.verticalPadding = _br.ReadUInt16();
            imgDataObj.horizontalPadding = _br.ReadUInt16();
            imgDataObj.imageHeight = _br.ReadUInt16();
            imgDataObj.imageWidth = _br.ReadUInt16();
            var unk3 = _br.ReadUInt32();
            imgDataObj.imageSize2 = _br.ReadUInt32();

            // 44 bytes of fields come before the skipped remainder.
            _br.ReadBytes((int)headerLength - 44);

            PhotoDbMhodData mhodData = this.readMHOD();
            if (mhodData.mhodTypeIsStringData)
            {
                imgDataObj._dataString = mhodData.strVal;
            }
            else
            {
                // A non-string nested record aborts the whole parse, because this exception
                // propagates up to Parse.
                throw new ApplicationException("Unexpected value in Photo database.  MHNI encountered unexpected MHOD type.");
            }

            return imgDataObj;
        }


        /// <summary>
        /// Decodes stringLength bytes as UTF-16 little-endian. The length counts bytes, not
        /// characters, so 10 bytes give 5 characters.
        /// </summary>
        private string readMHODstring(int stringLength)
        {
            byte[] bytes = this._br.ReadBytes(stringLength);
            string value = Encoding.Unicode.GetString(bytes, 0, stringLength);
            return value;
        }

        /// <summary>
        /// Decodes stringLength bytes as UTF-8.
        /// </summary>
        private string readUTF8MHODstring(int stringLength)
        {
            byte[] bytes = this._br.ReadBytes(stringLength);
            return Encoding.UTF8.GetString(bytes, 0, stringLength);
        }

        /// <summary>
        /// Reads the album list header (12 bytes of fields) and then exactly the declared number of
        /// albums.
        /// </summary>
        private List<PodImageAlbum> readMHLA()
        {

            var mhla = _br.ReadChars(4);
            var headerLength = _br.ReadUInt32();
            var numAlbums = _br.ReadUInt32();

            List<PodImageAlbum> albums = new List<PodImageAlbum>();

            _br.ReadBytes((int)headerLength - 12);

            for (int childNum = 0; childNum < numAlbums; childNum++)
            {
                albums.Add(readMHBA());
            }

            return albums;
        }

        /// <summary>
        /// Reads one album: header fields (32 bytes), then mhodCount name records, then imageCount
        /// item records whose image IDs fill trackIDs in order.
        /// </summary>
        private PodImageAlbum readMHBA()
        {

            PodImageAlbum podImageAlbum = new PodImageAlbum();
            var mhba = _br.ReadChars(4);
            var headerLength = _br.ReadUInt32();
            var totalLength = _br.ReadUInt32();
            var mhodCount = _br.ReadUInt32();
            var imageCount = _br.ReadUInt32();

            // Sized from the header so that each item record below fills one slot.
            podImageAlbum.trackIDs = new uint[imageCount];

            var id = _br.ReadUInt32();
            var unk1 = _br.ReadUInt32();
            var unk2 = _br.ReadUInt16();

            uint nextUID = _br.ReadByte();
            uint nextGroup = _br.ReadByte();

            _br.ReadBytes((int)headerLength - 32);

            for (int childNumber = 0; childNumber < mhodCount; childNumber++)
            {

                // Each child overwrites the name, so the last name record wins.
                var mhod = readAlbumNameMHOD();

                if (mhod != null)
                {
                    podImageAlbum.albumName = mhod;
                }
            }





            // Appends the item count, so a name of Trip with 12 images becomes "Trip (12 Items)".
            // With no name record the null name formats as empty, giving " (12 Items)".
            podImageAlbum.albumName = string.Format("{0} ({1} Items)", podImageAlbum.albumName, imageCount);

            for (uint itemNum = 0; itemNum < imageCount; itemNum++)
            {

                var returnedID = readMHIA();

                podImageAlbum.trackIDs[itemNum] = returnedID;


            }
            return podImageAlbum;
        }

        /// <summary>
        /// Reads one album item and returns its image ID; 20 bytes of fields come before the
        /// skipped remainder.
        /// </summary>
        uint readMHIA()
        {
            var mhia = _br.ReadChars(4);
            var headerLength = _br.ReadUInt32();


            var unk1 = _br.ReadUInt32();
            var unk2 = _br.ReadUInt32();
            var imgID = _br.ReadUInt32();
            _br.ReadBytes((int)headerLength - 20);
            return imgID;
        }

        /// <summary>
        /// Reads the file list header (12 bytes of fields) and then the declared number of file
        /// entries.
        /// </summary>
        private PhotoDatabaseFileType[] readMHLF()
        {

            var mhlf = _br.ReadChars(4);
            var headerLen = _br.ReadUInt32();
            var numFiles = _br.ReadUInt32();

            _br.ReadBytes((int)headerLen - 12);

            List<PhotoDatabaseFileType> photoDatabaseFileTypes = new List<PhotoDatabaseFileType> { };

            for (int itemNumber = 0; itemNumber < numFiles; itemNumber++)
            {
                PhotoDatabaseFileType fileType = readMHIF();
                photoDatabaseFileTypes.Add(fileType);

            }
            return photoDatabaseFileTypes.ToArray();
        }

        /// <summary>
        /// Reads one file entry's correlation ID and image size; 24 bytes of fields come before the
        /// skipped remainder.
        /// </summary>
        PhotoDatabaseFileType readMHIF()
        {
            PhotoDatabaseFileType fType = new PhotoDatabaseFileType();
            var mhif = _br.ReadChars(4);//0x0
            var headerLen = _br.ReadUInt32();//4
            var unk1 = _br.ReadUInt32();//8
            var unk2 = _br.ReadUInt32();//0x0C
            fType.correlationID = _br.ReadUInt32();//0x10
            fType.imageSize = _br.ReadUInt32();// 0x14

            _br.ReadBytes((int)headerLen - 24);
            return fType;
        }

        /// <summary>
        /// Builds the device image format from the first image only. It records the correlation IDs
        /// of that image's largest and smallest sub-images, whether the largest is full resolution,
        /// and the file-name entry's correlation ID when one exists. Returns null when there are no
        /// images.
        /// </summary>
        PodDeviceImageFormat GetPodImageFormat(IEClassicPhotosDatabase cpd)
        {
            if (cpd == null || cpd.imageData == null || cpd.imageData.Length == 0)
            {
                return null;
            }
            PodImageData pid = cpd.imageData[0];
            IEPodSubImageData largestImgData = pid.largestSubDataImg();
            IEPodSubImageData smallestImgData = pid.smallestSubDataImg();
            PodDeviceImageFormat deviceImageFormat = new PodDeviceImageFormat();

            deviceImageFormat.largeCorrelationID = largestImgData.correlationID;
            deviceImageFormat.fullResAvailable = largestImgData.isFullResolutionType();
            deviceImageFormat.smallCorrelationID = smallestImgData.correlationID;
            deviceImageFormat.fileNameAvailable = pid.containsFileName();
            if (deviceImageFormat.fileNameAvailable)
            {
                deviceImageFormat.fileNameCorrID = pid.correlationIDOfFileName();
            }

            return deviceImageFormat;
        }

    }


    /// <summary>
    /// Holds one nested record's result as either a string or a thumbnail entry;
    /// mhodTypeIsStringData says which field is set.
    /// </summary>
    class PhotoDbMhodData
    {
        public bool mhodTypeIsStringData;
        public string strVal;
        public IEPodSubImageData podSubImgData;

        public PhotoDbMhodData(string str)
        {
            this.strVal = str;
            this.mhodTypeIsStringData = true;
        }

        public PhotoDbMhodData(IEPodSubImageData subImgData)
        {
            this.podSubImgData = subImgData;
            this.mhodTypeIsStringData = false;
        }
    }
}
