/*
 * Builds item thumbnails on a single background thread fed from a bounded queue. AddFSIToQueue
 * marks an item Loading, puts it at the front of the queue and starts a worker thread if none is
 * running. The worker takes items from the front and calls CreateThumbnail until the queue is
 * empty or the application exits. An item's SpecialIconStatus records its place in this cycle:
 * only Unknown items are accepted, and items dropped from the queue are set back to Unknown so
 * they can be added again.
 */
namespace iExplorer
{
    using System;
    using System.Collections.Generic;
    using System.Drawing.Imaging;
    using System.Threading;
    using System.Windows;
	using iExplorer.Exceptions;


	/// <summary>
	/// Manager of loading file thumbnails. Handles load queue etc.
	/// </summary>
	class IEThumbnailCacheManager
	{

        #region Class variables
		/// <summary>
		/// This caps the number of waiting items. Adding a 41st item evicts the one at index 40,
		/// which is the oldest because new items go to the front.
		/// </summary>
		private const int MAX_QUEUE_SIZE = 40;

		// shared instance
		private static IEThumbnailCacheManager _sharedInstance;
        private List<IEFileSystemItem> queue = new List<IEFileSystemItem>();

		#endregion
		#region Class Properties
		public static IEThumbnailCacheManager SharedInstance
		{
			get
			{
				if (_sharedInstance == null)
					_sharedInstance = new IEThumbnailCacheManager();
				return IEThumbnailCacheManager._sharedInstance;
			}
		}

		#endregion
		#region Init methods
		// singleton
		private IEThumbnailCacheManager()
		{
			_appIsRunning = true;
            // The manager starts paused so that the first add starts the worker thread.
            b_isPaused = true;
			queue = new List<IEFileSystemItem>();
			Application.Current.Dispatcher.BeginInvoke(new Action(() =>
			{
				if(Application.Current != null)
					Application.Current.Exit += new ExitEventHandler(Current_Exit);
				
			}));
        }
		#endregion

        bool b_isPaused;
		bool _appIsRunning;
		void Current_Exit(object sender, ExitEventArgs e)
		{
			_appIsRunning = false;
		}

        #region Thumbnail Queue Control Methods
            /// <summary>
            /// Pulls the next IEFSI off the queue, returns null if none exist.
            /// </summary>
            /// <returns></returns>
            IEFileSystemItem pullNextFSIOffQueue()
            {
                IEFileSystemItem returnFSI = null;
                lock (queue)
                {
                    if (queue.Count > 0)
                    {
                        returnFSI = queue[0];
                        queue.Remove(returnFSI);
                    }
                }
                return returnFSI;
            }

    		/// <summary>
    		/// Thread's main loop. Pulls IEFSI's off queue & calls createThumbnail method. 
    		/// </summary>
    		void processQueue()
            {
                b_isPaused = false;
                IEFileSystemItem findAlbumArtJob = this.pullNextFSIOffQueue();

                // Clearing _appIsRunning on exit stops the loop after the current item. The item
                // being processed has already left the queue, so KillQueue does not affect it.
                while (findAlbumArtJob != null && _appIsRunning)
                {
                    findAlbumArtJob.CreateThumbnail();                                                             
                    findAlbumArtJob.DisplayImage = null;
                    findAlbumArtJob = this.pullNextFSIOffQueue();
                }

                // This is set once the queue is found empty, so a later add starts a fresh thread.
                b_isPaused = true;
            }

        #region Public Methods
		    /// <summary>
		    /// Completely empties waiting queue. Rest of the process in queue is not cancelled.
		    /// </summary>
		    internal static void KillQueue()
		    {
                 lock (SharedInstance.queue)
                {
			        foreach (IEFileSystemItem fsi in SharedInstance.queue)
			        {
				        // Resetting these items to Unknown lets them be queued again, since
				        // AddFSIToQueueInternal ignores any other status.
				        fsi.SpecialIconStatus = IESpecialIconStatus.Unknown;
			    	}
                    SharedInstance.queue.Clear();
                }
		    }

            void AddFSIToQueueInternal(IEFileSystemItem fsi)
            {
                if (fsi.SpecialIconStatus != IESpecialIconStatus.Unknown)
                {
                    return;
                }

                // 20971520 is 20 × 1024 × 1024 bytes. A null FileLength makes the lifted
                // comparison false, so an item with no known length is marked NotAvailable. The
                // exception is a device path under an app-access node, which is queued at any
                // size.
                if (fsi.FileLength < 20971520 || (fsi.FSIType == FSItemType.DevicePath && fsi.ParentNode.FSIType == FSItemType.AppAccess))
                {
                    fsi.SpecialIconStatus = IESpecialIconStatus.Loading;

                    lock (queue)
                    {
                        if (!queue.Contains(fsi))
                        {
                            // Inserting at index 0 makes the queue last-in first-out, so the most
                            // recently requested thumbnails are built first.
                            queue.Insert(0, fsi);
                            if (queue.Count > MAX_QUEUE_SIZE)
                            {
                                queue[MAX_QUEUE_SIZE].SpecialIconStatus = IESpecialIconStatus.Unknown;
                                queue.RemoveAt(MAX_QUEUE_SIZE);
                            }
                        }
                    }
                }
                else
                {
                    fsi.SpecialIconStatus = IESpecialIconStatus.NotAvailable;
                }

                // The pause flag is checked and cleared under the queue lock, so only one caller
                // starts a thread.
                bool startThread = false;
                lock (queue)
                {
                    if (b_isPaused == true)
                    {
                        b_isPaused = false;
                        startThread = true;
                    }
                }
                // This also runs when the item was rejected as too large. A worker started on an
                // empty queue exits at once.
                if (startThread)
                {
                    Thread queueThread = new Thread(processQueue);
                    queueThread.Name = "ThumbnailCacheManagerThread";
                    queueThread.Start();
                }                
            }

            public static void AddFSIToQueue(IEFileSystemItem fsi)
            {
                SharedInstance.AddFSIToQueueInternal(fsi);
            }

        #endregion
        #endregion

    }//class
}//namespace
