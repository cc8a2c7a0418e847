/*
 * Loads a device's media and photo databases and holds the parsed results for the views. The
 * constructor creates the media collection and one media-load task for the manager's lifetime,
 * while photo loads get a fresh task from NewLoadAndParsePhotosTask on each call. The media load
 * tries three library layouts in a fixed order: the SQLite MediaLibrary.sqlitedb, then the three
 * .itdb files, then iTunesDB. Each layout is first copied from the device into a local cache file,
 * and the wait blocks until the copy is done. The first layout found is parsed, and the tracks may
 * then be matched against the iTunes library.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using iExplorer.Database_Parsing.Media;
using iExplorer.Database_Parsing.Photos;
using iExplorer.Properties;
using iExplorer.Tasks;
using iExplorer.Utilities;
using MahApps.Metro.IconPacks;
using JetBrains.Annotations;

#pragma warning disable 1591

namespace iExplorer
{
    [UsedImplicitly(ImplicitUseTargetFlags.WithMembers)]
    public class IEDeviceDatabaseManager : INotifyPropertyChanged
    {
        /// <summary>
        /// NotLoaded is 0, so it is also the value a fresh field of this type starts with.
        /// </summary>
        public enum DatabaseStatus
        {
            NotLoaded = 0x0,
            Loading,
            Loaded,
            FailedToLoad
        }

        /// <summary>
        /// This is a plain field rather than a property, so assigning it raises no PropertyChanged.
        /// </summary>
        public DatabaseStatus MediaLibraryDBStatus;     // ITUNESdb, MediaLibrary.sqlitedb

		private IEDeviceRootFSI _dRootFSI;
        public IEDeviceRootFSI DeviceRootFSI
        {
            get { return _dRootFSI; }
            // The same setter pattern is used throughout: an equal value returns early, so
            // bindings are notified only on a real change.
            set { if (Equals(_dRootFSI, value)) return; _dRootFSI = value; OnPropertyChanged(); }
        }

        private IEDeviceMediaCollection _mediaCollection;
        public IEDeviceMediaCollection MediaCollection
        {
            get { return _mediaCollection; }
            set { if (Equals(_mediaCollection, value)) return; _mediaCollection = value; OnPropertyChanged(); }
        }


        private IEDevicePhotoCollection _photoCollection;
        public IEDevicePhotoCollection PhotoCollection
        {
            get { return _photoCollection; }
            set { if (Equals(_photoCollection, value)) return; _photoCollection = value; OnPropertyChanged(); }
        }

        /// <summary>
        /// An auto transfer (or a recovery of ratings and play counts) is running; the views
        /// disable their buttons that would start another.
        /// </summary>
        public static bool AutoTransferInProgress { get; set; }

        private IEClassicPhotosDatabase _classicPhotosDatabase;
        public IEClassicPhotosDatabase ClassicPhotosDatabase
        {
            get { return _classicPhotosDatabase; }
            set { if (Equals(_classicPhotosDatabase, value)) return; _classicPhotosDatabase = value; OnPropertyChanged(); }
        }


        /// <summary>
        /// This is get-only and assigned once in the constructor, unlike the photo task, which
        /// callers replace with NewLoadAndParsePhotosTask.
        /// </summary>
        public IETask LoadAndParseMediaTask { get; }

		private IETask _loadAndParsePhotosTask;
        public IETask LoadAndParsePhotosTask
        {
            get { return _loadAndParsePhotosTask; }
            set { if (Equals(_loadAndParsePhotosTask, value)) return; _loadAndParsePhotosTask = value; OnPropertyChanged(); }
        }

        private IETask _autoSyncTask;
        public IETask AutoTransferTask
        {
            get { return _autoSyncTask; }
            set { if (Equals(_autoSyncTask, value)) return; _autoSyncTask = value; OnPropertyChanged(); }
        }


		public const string busyStatus_loadingMediaLibrary = "Loading Media Library...";


		public IEDeviceDatabaseManager(IEDeviceRootFSI devRootFSI)
		{
			DeviceRootFSI = devRootFSI;
			MediaCollection = new IEDeviceMediaCollection();
			LoadAndParseMediaTask = new IETask(loadAndParseMedia, "loading Media Database");
		}



		public IETask NewLoadAndParsePhotosTask()
		{
			var t = new IETask(LoadAndParsePhotos, "loading Photos Database");
			// The continuation runs only when the task faults, for example when a photo parser
			// throws. A successful load posts no message.
			t.Task.ContinueWith(t2 => { Snack.QueueMessage("Photo database load failed"); }, TaskContinuationOptions.OnlyOnFaulted);
			return t;
		}


        private void loadAndParseMedia()
        {
	        // The order decides the parser. For example, a device with no MediaLibrary.sqlitedb
	        // but with all three .itdb files is parsed by the iOS 3/4 parser. If no layout is
	        // found, the exception faults the task, and the iTunes matching below is skipped.
	        var loadedMedia = LoadIOS5TypeMediaLibrary();
			if (!loadedMedia)
				loadedMedia = LoadIOS3TypeMediaLibrary();
			if (!loadedMedia)
				loadedMedia = LoadITunesDBTypeLibrary();
			if (!loadedMedia)
		        throw new Exception("Error loading media database");

	        if (Settings.Default.CheckiTunesForExistingTracks)
		        MatchDatabaseItemsToiTunesLibrary();
        }


        private bool LoadITunesDBTypeLibrary()
        {
	        // On a classic drive this gives "iPod_Control/iTunes/iTunesDB", and on iOS it gives
	        // "iTunes_Control/iTunes/iTunesDB".
	        var iTunesDbFilePath = DeviceRootFSI.ITunesControlDirectoryName.UriCombine("iTunes/iTunesDB");

	        // A missing file leaves file null, and so does a missing cache result, so either case
	        // returns false.
	        var file = DeviceRootFSI.FSIMedia.ChildWithPath(iTunesDbFilePath)?.CacheFile();
	        file?.Wait();

	        if (file?.Result != null)
	        {
		        var parser = new MPITunesDBParser(DeviceRootFSI);
		        // Unlike the other two parsers, this one is given the device root, not this
		        // manager.
		        parser.StartParser();

		        return true;
	        }

	        return false;
        }


        private bool LoadIOS3TypeMediaLibrary()
		{
			var libraryItdbPath = DeviceRootFSI.ITunesControlDirectoryName.UriCombine("iTunes/iTunes Library.itlp/Library.itdb");
			var dynamicItdbPath = DeviceRootFSI.ITunesControlDirectoryName.UriCombine("iTunes/iTunes Library.itlp/Dynamic.itdb");
			var locationsItdbPath = DeviceRootFSI.ITunesControlDirectoryName.UriCombine("iTunes/iTunes Library.itlp/Locations.itdb");

			// All three files must exist. If any one is missing, the method returns false and the
			// iTunesDB layout is tried next.
			var libraryItdb = DeviceRootFSI.FSIMedia.ChildWithPath(libraryItdbPath);
            var dynamicItdb = DeviceRootFSI.FSIMedia.ChildWithPath(dynamicItdbPath);
            var locationsItdb = DeviceRootFSI.FSIMedia.ChildWithPath(locationsItdbPath);
            //find the file in the folder structure

            if (libraryItdb != null && dynamicItdb != null && locationsItdb != null)
			{
				// The three caches are awaited one after another, before any result is read.
				libraryItdb.CacheFile().Wait();
				dynamicItdb.CacheFile().Wait();
    			locationsItdb.CacheFile().Wait();

				var libCachePath = libraryItdb.CacheFile().Result;
                var dinCachePath = dynamicItdb.CacheFile().Result;
                var locCachePath = locationsItdb.CacheFile().Result;

				var parser = new MPMediaLibraryParseriOS3_4(this, libCachePath, dinCachePath, locCachePath);

                //parse the data
                parser.ParseMediaLibrary();

				return true;
			}

			return false;
		}


		/// <summary>
		/// The SQLite library can keep recent changes in its -wal and -shm companions. SQLite only
		/// finds them under the database's own name plus "-wal" and "-shm", so they are moved
		/// beside the cached copy. A companion that is not on the device is skipped: a database
		/// at rest needs neither.
		/// </summary>
		private bool LoadIOS5TypeMediaLibrary()
		{
			var mediaLibraryPath = DeviceRootFSI.ITunesControlDirectoryName.UriCombine("iTunes/MediaLibrary.sqlitedb");
			var fsiFile = DeviceRootFSI.FSIMedia.ChildWithPath(mediaLibraryPath);

			// No SQLite library on the device returns false, so the .itdb layout is tried next.
			if (fsiFile == null)
				return false;

			var cacheTask = fsiFile.CacheFile();
			cacheTask.Wait();
			var cPath = cacheTask.Result;



			// The companions are looked up on the device under the database's own path with the
			// suffix appended.
			var fsiFile_shm = DeviceRootFSI.FSIMedia.ChildWithPath(mediaLibraryPath + "-shm");
			var fsiFile_wal = DeviceRootFSI.FSIMedia.ChildWithPath(mediaLibraryPath + "-wal");

			fsiFile_shm?.CacheFile().Wait();
			fsiFile_wal?.CacheFile().Wait();

			// An absent companion leaves its path null, and File.Exists returns false for null, so
			// the moves below skip it.
			var shmPath = fsiFile_shm?.CachedFilePath;
			var walPath = fsiFile_wal?.CachedFilePath;

			// The target is checked first because File.Move throws when the destination already
			// exists. A companion already moved on an earlier load stays in place.
			if (File.Exists(shmPath) && !File.Exists(cPath + "-shm"))
				File.Move(shmPath, cPath + "-shm");
			if (File.Exists(walPath) && !File.Exists(cPath + "-wal"))
				File.Move(walPath, cPath + "-wal");

			var parser = new MPMediaLibraryParseriOS5(this, cPath);

			//parse the data
			parser.ParseMediaLibrary();

			// Once the main file exists, the method returns true after parsing. Exceptions from
			// the parser propagate to the task.
			return true;
		}



        public void MatchDatabaseItemsToiTunesLibrary()
		{
			// StartNewAndWait blocks until matching ends, so the flag below is set only after the
			// wait returns.
			IETask.StartNewAndWait("Matching device items to iTunes database...", () =>
			{
				var tracks = MediaCollection.MediaTracks;
				MPiTunesLibrary.MatchDeviceTracksToiTunesTracks(ref tracks);
			});

			MediaCollection.matchedDeviceMediaCollectionWithiTunesLibrary = true;
		}




        private void LoadAndParsePhotos()
        {
	        // The iOS 5 photo parser is tried first. When it reports false, the classic photo
	        // database parser runs instead.
	        var res = new MPPhotosParseriOS5(DeviceRootFSI).Start();
			if (res)
		        return;

	        new MPPhotoDatabaseParser(DeviceRootFSI).StartParsing();
        }







		#region OnPropertyChanged
		/// <summary>
		/// The event's backing field is marked NonSerialized, so subscribed handlers are not
		/// serialized with the object.
		/// </summary>
		[field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        [NotifyPropertyChangedInvocator]
        public virtual void OnPropertyChanged([CanBeNull] [CallerMemberName] string propertyName = null)
        {
            // With CallerMemberName, a setter that calls this with no argument passes its own
            // property name.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion
    }
}
#pragma warning restore 1591
