using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using SelmelinLibrary;

namespace iExplorer.Database_Parsing.Photos {
	class MPPhotoDatabaseParser {

		private readonly IEDeviceRootFSI _deviceRootFSI;

		// Parser stuff
		private BinaryReader _br;
		private string _databaseLocalPath;

		public MPPhotoDatabaseParser(IEDeviceRootFSI devRootFSI) {
			_deviceRootFSI = devRootFSI;
		}

		/**
      * Start parsing the classic iPod database
      */
		public bool StartParsing() {
			bool didBeginParsing = false;
			IEFileSystemItem photoDBFSI = _deviceRootFSI.FSIMedia.GetChildWithPath("Photos/Photo Database");
			if(photoDBFSI != null) {
				string photoFilePath = photoDBFSI.CachedFilePath;
				if(photoFilePath != null) {
					_databaseLocalPath = photoFilePath;
					// Parsing runs on a background thread; true means the thread started, not that
					// loading succeeded.
					System.Threading.Thread parserThread = new System.Threading.Thread(ParserThreadStart);
					parserThread.Start();
					didBeginParsing = true;
				}
			}
			return didBeginParsing;
		}

		/**
       * The start of the parser thread.
       */
		private void ParserThreadStart() {
			try {
				// The stream is closed once parsing finishes.
				using(FileStream fs = new FileStream(_databaseLocalPath, FileMode.Open)) {
					_br = new BinaryReader(fs, Encoding.UTF8);

					StartReadingDatabase();
				}

				_deviceRootFSI.DeviceDatabaseManager.PhotosDBStatus = IEDeviceDatabaseManager.DatabaseStatus.Loaded;
			} catch (Exception ex) {
				Console.WriteLine(ex.ToString());
				_deviceRootFSI.DeviceDatabaseManager.PhotosDBStatus = IEDeviceDatabaseManager.DatabaseStatus.FailedToLoad;
			}

			// always refresh the children to pick up the failure or success icons
			_deviceRootFSI.DeviceDatabaseManager.DeviceRootFSI.FSIPhotosRoot.RefreshChildren();

			// The status item is removed and cleared only after the status and view are updated.
			Selmelin.MPStatusManager.RemoveItem(_deviceRootFSI.DeviceDatabaseManager.PhotoLibraryStatusItem);
			_deviceRootFSI.DeviceDatabaseManager.PhotoLibraryStatusItem = null;
		}

		/**
      * This is the expected method to begin parsing the PhotoDatabase database for a classic ipod.  This method 
      * assumes that the PhotoDatabase has already been loaded into the local path set by StartParsing.
      */
		private void StartReadingDatabase() {
			// Parse errors are logged and passed on, so the caller marks the database as failed.
			try {
				// create the new classic database object
				IEClassicPhotosDatabase cpd = new IEClassicPhotosDatabase();

				// Returns 0 for an empty file, so no datasets are read and an empty database is
				// still stored.
				uint datasetCount = readMHFD();
				for(int i = 0; i < datasetCount; i++) {
					uint datasetType = readMHSD();

					// Unknown dataset types are not skipped; their bytes would be read as the next
					// mhsd header.
					switch(datasetType) {
						case 1:
							cpd.imageData = readMHLI(); // read the image list
							break;

						case 2:
							cpd.albums = readMHLA(); // read the Album List
							break;

						case 3:
							cpd.fileItems = readMHLF(); // read the File List
							break;
					}
				}

				// now use this data to generate the image format object
				cpd.imageFormat = GetPodImageFormat(cpd);

				// now tell the data store to accept the new database
				_deviceRootFSI.DeviceDatabaseManager.ClassicPhotosDatabase = cpd;
			}
			catch(Exception ex) {
				Console.WriteLine(ex.ToString());
				throw;
			}
		}

		/**
      * This will parse an mhfd section and return the number of data sections that follow
      */
		private uint readMHFD() {
			if(_br.BaseStream.Length == 0) {
				return 0;
			}

			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			/*uint unknownA = */
			_br.ReadUInt32();
			/*uint unknownB = */
			_br.ReadUInt32();
			/*uint nextUnusedIDFromOne = */
			_br.ReadUInt32();
			uint datasetCount = _br.ReadUInt32();
			/*uint unknownC = */
			_br.ReadUInt32();
			/*uint unknownD = */
			_br.ReadUInt32();
			// The fixed fields above take 32 bytes, so this skips whatever the header declares
			// beyond them; a header length under 32 gives a negative count and ReadBytes throws.
			_br.ReadBytes((int)headerLen - 32);

			return datasetCount;
		}

		/**
      * This will parse the mhsd sections of the database        
      */
		private uint readMHSD() {
			_br.ReadChars(4);
			uint headerLength = _br.ReadUInt32();
			/*uint theLength =*/
			_br.ReadUInt32();
			uint datasetType = _br.ReadUInt32();

			_br.ReadBytes((int)headerLength - 16);

			return datasetType;
		}

		/**
      * Parse the mhli section of the database.  This will return an array of image data objects found.
      */
		private PodImageData[] readMHLI() {
			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			uint mhiiCount = _br.ReadUInt32();

			_br.ReadBytes((int)headerLen - 12);

			PodImageData[] arr = new PodImageData[mhiiCount];

			for(int i = 0; i < mhiiCount; i++) {
				arr[i] = readMHII();
			}

			return arr;
		}

		/**
      * Parse the mhlA mhod chunks of an album info chunk
      * 
      * mhlA - "mhifont" (Font information?)
      *  |
      *  -- mhla - "mhlalbum" (album list chunk)
      *      |
      *      -- mhba - "mhbaalbm" (album info chunk)
      *          |
      *          -- mhod - "mhodalbum" (album title, type 100e)
      *          -- mhia - "mhiaalbum" (album item)
      *          -- mhia - "mhiaalbum" (album item)
      */
		private List<PodImageAlbum> readMHLA() {
			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			uint mhbaCount = _br.ReadUInt32();

			List<PodImageAlbum> arr = new List<PodImageAlbum>();

			_br.ReadBytes((int)headerLen - 12);

			for(int i = 0; i < mhbaCount; i++) {
				arr.Add(readMHBA());
			}

			return arr;
		}

		private PodImageAlbum readMHBA() {
			PodImageAlbum returnAlbum = new PodImageAlbum();

			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			/*uint theLength*/
			_br.ReadUInt32();
			uint mhodCount = _br.ReadUInt32();
			uint mhiaCount = _br.ReadUInt32();
			returnAlbum.trackIDs = new uint[mhiaCount];
			/*uint mhbaID*/
			_br.ReadUInt32();
			// There are 8 unknown/unused bytes.  2 at the end of this section.
			_br.ReadUInt32();
			_br.ReadUInt16();
			_br.ReadByte();
			_br.ReadByte();

			// 32 bytes of fixed fields were read above; the rest of the declared header is
			// skipped.
			_br.ReadBytes((int)headerLen - 32);//skip

			// parse the mhods for this album object
			for(int i = 0; i < mhodCount; i++) {
				dynamic retVal = readAlbumNameMHOD();
				if(retVal != null) {
					returnAlbum.albumName = retVal;
				}
			}

			// The item count is appended even when no name mhod was found, giving " (N Items)"
			// with an empty name.
			returnAlbum.albumName = String.Format("{0} ({1} Items)", returnAlbum.albumName, mhiaCount);

			// parse the mhias for this album object
			for(int i = 0; i < mhiaCount; i++) {
				returnAlbum.trackIDs[i] = readMHIA();
			}
			return returnAlbum;
		}

		private uint readMHIA() {
			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			//uint theLength
			_br.ReadUInt32();
			//uint mhodCount
			_br.ReadUInt32();
			/*uint trackID*/
			uint trackID = _br.ReadUInt32();
			// 20 bytes of fixed fields precede the skip.
			_br.ReadBytes((int)headerLen - 20);//skip
			return trackID;
		}

		/**
       * Parse the mhlf section which tells us more about the full sizes of the images on the ipod
       */
		private PhotoDatabaseFileType[] readMHLF() {
			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			uint mhifCount = _br.ReadUInt32();

			_br.ReadBytes((int)headerLen - 12);

			List<PhotoDatabaseFileType> mhifItems = new List<PhotoDatabaseFileType>();
			for(int i = 0; i < mhifCount; i++) {
				mhifItems.Add(readMHIF());
			}

			return mhifItems.ToArray();
		}

		/**
       * Parse an mhif inside the mhlf chunk.  These MHIF items help us know which files are full sized
       * and how large they are.
       */
		private PhotoDatabaseFileType readMHIF() {
			PhotoDatabaseFileType pft = new PhotoDatabaseFileType();

			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			/*uint skip_A = */
			_br.ReadUInt32();
			/*uint skip_B = */
			_br.ReadUInt32();
			pft.correlationID = _br.ReadUInt32();
			pft.imageSize = _br.ReadUInt32();

			_br.ReadBytes((int)headerLen - 24);
			return pft;
		}

		/**
       * This method parses through the available information in the classic database and returns an object
       * that can be used to guess the image format on the device.  The information is a bit obscure, so 
       * a best guess is made to figure out what formats can be found on the device (for photo conversion purposes).
       */
		private PodDeviceImageFormat GetPodImageFormat(IEClassicPhotosDatabase cpd) {
			// With no images there is nothing to infer formats from, so the format stays null.
			if(cpd == null || cpd.imageData == null || cpd.imageData.Length <= 0) {
				return null;
			}

			// Only the first image is sampled; the formats are assumed to be the same for every
			// image on the device.
			PodImageData pid = cpd.imageData[0];
			IEPodSubImageData largestImg = pid.largestSubDataImg();
			IEPodSubImageData smallestImg = pid.smallestSubDataImg();

			PodDeviceImageFormat pdif = new PodDeviceImageFormat();
			pdif.largeCorrelationID = largestImg.correlationID;
			pdif.fullResAvailable = largestImg.isFullResolutionType();
			pdif.smallCorrelationID = smallestImg.correlationID;
			pdif.fileNameAvailable = pid.containsFileName();
			if(pdif.fileNameAvailable) {
				pdif.fileNameCorrID = pid.correlationIDOfFileName();
			}

			return pdif;
		}

		/**
      * Parse the mhii section of the database
      * 
      * mhli - "mhlilist" (Image list chunk)
      *  |
      *  -- mhii - "mhiiiimage" (Image info chunk)
      *      |
      *      -- mhni - "mhninail" (Thumbnail location info)
      *      -- mhni - "mhninail" (Thumbnail location info)
      *      -- mhni - "mhninail" (Thumbnail location info)
      *      -- mhni - "mhninail" (Thumbnail location info)
      *         
      */
		private PodImageData readMHII() {
			PodImageData returnPid = new PodImageData(_deviceRootFSI);

			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			/*uint theLength = */
			_br.ReadUInt32();
			uint mhodCount = _br.ReadUInt32();
			returnPid.idNum = _br.ReadUInt32();
			/*uint skip_B = */
			_br.ReadUInt64(); // It jumps from ID to 8 bytes containing a *pointer* to original image chunk
			/*uint skip_C = */
			_br.ReadUInt32();
			returnPid.rating = _br.ReadUInt32();
			/*uint skip_D = */
			_br.ReadUInt32();

			// iPod images store "seconds since midnight, 1904" for their dates.
			returnPid.originalDate = (new DateTime(1904, 1, 1, 0, 0, 0, 0)).AddSeconds(_br.ReadUInt32());
			returnPid.digitaizedDate = (new DateTime(1904, 1, 1, 0, 0, 0, 0)).AddSeconds(_br.ReadUInt32());

			returnPid.sizeOfOriginal = _br.ReadUInt32();
			// 52 is the byte count of the fixed fields read above; anything the header adds past
			// them is skipped.
			_br.ReadBytes((int)headerLen - 52); // skip remaining bytes in this chunk;

			// mhods found after mhodCount -- we need to skip to the end of this chunk
			// before returning
			List<IEPodSubImageData> subDatas = new List<IEPodSubImageData>();
			for(int i = 0; i < mhodCount; i++) {
				PhotoDbMhodData reVal = readMHOD();
				if(reVal != null) {
					// A string mhod becomes a sub-image entry that only carries the string, so
					// subDatas mixes thumbnail entries and string entries.
					dynamic _objToAdd = reVal.podSubImgData;
					if(reVal.mhodTypeIsStringData) {
						_objToAdd = new IEPodSubImageData(reVal.strVal);
					}
					subDatas.Add(_objToAdd);
				}
			}

			returnPid.subDatas = subDatas.ToArray();

			return returnPid;
		}

		/**
       * This reads in the mhod section of an album record in the photo database.  Each album record is a collection 
       * of mhods plus several utility mhias which point to actual image files in the database.
       * 
       * The mhod simply records the album title as a UTF8 string.
       */
		private string readAlbumNameMHOD() {
			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			/*uint theLength = */
			_br.ReadUInt32();
			/*uint typecode = */
			_br.ReadUInt16();
			_br.ReadByte();
			byte padding = _br.ReadByte();
			_br.ReadBytes((int)headerLen - 16);

			uint albumNameLen = _br.ReadUInt32();
			_br.ReadUInt32(); // Unknown Variable
			_br.ReadUInt32(); // Unknown Variable
			string returnString = readUTF8MHODstring((int)albumNameLen);

			// The trailing padding byte count from the header is consumed so the next chunk starts
			// aligned.
			_br.ReadBytes((int)padding);

			return returnString;
		}

		/**
       * This will read in an mhod section and return an object which continas a string value, or an mhni
       * thumbnail location description object.
       */
		private PhotoDbMhodData readMHOD() {
			PhotoDbMhodData rVal = null;

			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			uint theLength = _br.ReadUInt32();
			int typecode = _br.ReadUInt16();
			_br.ReadByte();
			byte padding = _br.ReadByte();

			// Skips past the 16 fixed header bytes; the body that follows depends on the type
			// code.
			_br.ReadBytes((int)headerLen - 16); // skip remaining things in this header -- type/length/headerlen sections

			// we use type codes to figure out where to read "strin lengths" from - if thats confusing, look aat
			// MHOD types in any documentation of the iTunesDB woudl have a good explanation...
			switch(typecode) {
				case 2:
				// Types 2 and 5 wrap an mhni, which itself ends with a nested mhod, so this
				// recurses once through readMHNI.
				case 5: // MHNI and MHOD have same ending
					rVal = new PhotoDbMhodData(readMHNI());
					_br.ReadBytes(padding); // skip extra stuff
					break;

				case 1:
					// type 1 prepends data in MHOD before string
					uint stringLength_1 = _br.ReadUInt32(); /*uint correlationID_1 = */
					_br.ReadUInt32(); // get corresponding ID from trailing stuff
					/*uint tail_1 =*/
					_br.ReadUInt32();
					rVal = new PhotoDbMhodData(readUTF8MHODstring((int)stringLength_1));
					_br.ReadBytes(padding);
					break;

				case 6:
					// Type 6 bodies are skipped as a whole using the total length minus the header
					// length, so nothing inside them is read.
					_br.ReadBytes((int)(theLength - headerLen)); // unknown mhod, skip it
					break;

				default:
					// assume its an iTunesDB UTF8 string buffer
					uint stringLength_2 = _br.ReadUInt32(); /*uint correlationID_2 = */
					_br.ReadUInt32(); // get corresponding ID from trailing stuff
					/*uint thing_2 =*/
					_br.ReadUInt32();
					// Unlike types 1 and 2/5, the default case decodes the body as UTF-16, not
					// UTF-8.
					rVal = new PhotoDbMhodData(readMHODstring((int)stringLength_2));
					_br.ReadBytes(padding); // skip extra stuff
					break;
			}

			return rVal;
		}

		/**
       * MHOD strings appear to be UTF16, 16bit-per-character strings that are NOT terminated 
       * in any manner.  Since they are described in the header section of the chunk, we can 
       * determine their length and convert them to .NET strings for envoiement usage.
       */
		private string readMHODstring(int stringLength) {
			byte[] cvt = _br.ReadBytes(stringLength);
			// Each UTF-16 character takes two bytes, so a length of 10 yields 5 characters.
			string returnString = Encoding.Unicode.GetString(cvt, 0, stringLength);
			return returnString;
		}

		/**
       * MHOD strings appear to be a simple, non null-terminated utf8 buffer. 
       * Thus, we simply parse in the required length, and put them in a normal .NET string, not
       * expecting any trailing null termination, as we appear to have use of.
       */
		private string readUTF8MHODstring(int stringLength) {
			byte[] cvt = _br.ReadBytes(stringLength);
			// The length is in bytes; multi-byte UTF-8 characters make the string shorter than the
			// length.
			string returnString = Encoding.UTF8.GetString(cvt, 0, stringLength);
			return returnString;
		}

		/**
       * Parse the mhni section of the database, which is an embedded structure telling us where the thumbnail
       * is located.        
       */
		private IEPodSubImageData readMHNI() {
			IEPodSubImageData returnData = new IEPodSubImageData();

			_br.ReadChars(4);
			uint headerLen = _br.ReadUInt32();
			/*uint theLength = */
			_br.ReadUInt32();
			/*uint mhod_c = */
			_br.ReadUInt32();
			returnData.correlationID = _br.ReadUInt32(); // corresponds with file type correlation ID
			returnData.iThumbOffset = _br.ReadUInt32();
			returnData.imageSize = _br.ReadUInt32();
			returnData.verticalPadding = _br.ReadUInt16();
			returnData.horizontalPadding = _br.ReadUInt16();
			returnData.imageHeight = _br.ReadUInt16();
			returnData.imageWidth = _br.ReadUInt16();
			/*uint unknown_E =*/
			_br.ReadUInt32();
			returnData.imageSize2 = _br.ReadUInt32();
			// 44 is the size of the fixed mhni fields read above.
			_br.ReadBytes((int)headerLen - 44); // skip the unknown contextual stuff

			// Every mhni is followed by exactly one mhod that must be a string; any other type
			// aborts the whole parse through the exception.
			PhotoDbMhodData res = readMHOD();

			if(res.mhodTypeIsStringData) {
				returnData._dataString = res.strVal;
			} else {
				throw new ApplicationException("Unexpected value in Photo database.  MHNI encountered unexpected MHOD type.");
			}

			return returnData;
		}
	}

	class PhotoDbMhodData {
		public bool mhodTypeIsStringData;

		public string strVal;
		public IEPodSubImageData podSubImgData;

		public PhotoDbMhodData(string str) {
			strVal = str;
			mhodTypeIsStringData = true;
		}

		public PhotoDbMhodData(IEPodSubImageData subImgData) {
			podSubImgData = subImgData;
			mhodTypeIsStringData = false;
		}
	}
}
