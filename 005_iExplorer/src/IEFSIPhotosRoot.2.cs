using System;
using System.Collections.Generic;
using System.Linq;
using iExplorer.Database_Parsing.Photos;
using iExplorer.Actions;

namespace iExplorer
{
     //Photos for pre iOS 5 devices will be a full IEFSIPhotosRoot listview,
    //but ones with the new .plist databases will only have the 'album' listview,
    //the actual photos will show up in the flat, top level directory view only.

    class IEFSIPhotosRoot  : IEFileSystemItem
    {

        #region METHODS
        IEDeviceDatabaseManager _deviceDatabaseManager;
        internal IEDeviceDatabaseManager DeviceDatabaseManager 
        {
            get { return this._deviceDatabaseManager; }
            set { this._deviceDatabaseManager = value;; }
        }
		#endregion

        public IEFSIPhotosRoot(IEDeviceRootFSI parentDeviceFSI)
            : base(parentDeviceFSI, FSItemType.PhotosRoot, null, "Photos", true)
		{
		}
        //for breadcrumbdropdown menu
        public override string MountedRelativePath
        {
            get { return this.DisplayName; }
        }

        public override Boolean IsMountable
        {
            get
            {
                return true;
            }
        }

		/// <summary>
		/// Each add is sent to the UI thread because _children and _navbarChildren are bound
		/// collections. The albums are rebuilt after the navbar list is cleared.
		/// </summary>
		private void AddFSIPhotoChildrenFromIOS5Database()
        {
            //foreach photo in IOS5 'ViewAllPhotos', create flat children
            foreach (MPPhotoImageInfo mppii in this.DeviceDatabaseManager.PhotoCollection.AllPhotoImageInfos)
            {
				IEFSIPhoto ip = new IEFSIPhoto(this, mppii);
								
				IEMainWindow.InvokeOnActiveOrNow(true, () => {
					this._children.Add(ip);
				});
			}

            //foreach photo album in MPPhotocollection, create them in the navbar.
            IEMainWindow.InvokeOnActiveOrNow(true, () => {
				
				this._navbarChildren.Clear();
			});
            
			foreach (MPPhotoAlbum mpa in this.DeviceDatabaseManager.PhotoCollection.AllPhotoAlbums)
			{
				IEFSIPhotoAlbum ipa = new IEFSIPhotoAlbum(this, mpa);
				IEMainWindow.InvokeOnActiveOrNow(true, () => {
					this._navbarChildren.Add(ipa);
				});
            }
		}
		
        /// <summary>
        /// Same layout as the iOS5 path, but built from the classic PodImageData and PodImageAlbum
        /// lists.
        /// </summary>
        public void AddFSIPhotoChildrenFromClassicDatabase()
        {
            ///Load the Photos into List view
            ///
            foreach (PodImageData pid in this.DeviceDatabaseManager.ClassicPhotosDatabase.imageData)
            {
				IEFSIPhoto ip = new IEFSIPhoto(this, pid);
				IEMainWindow.InvokeOnActiveOrNow(true, () => {
					this._children.Add(ip);
				});
			}

            IEMainWindow.InvokeOnActiveOrNow(true, () => {
				this._navbarChildren.Clear();
			});
			
            foreach (PodImageAlbum ipa in this.DeviceDatabaseManager.ClassicPhotosDatabase.albums)
            {
                IEFSIPhotoAlbum paFSI = new IEFSIPhotoAlbum( this, ipa);

			   IEMainWindow.InvokeOnActiveOrNow(true, () => {
					this._navbarChildren.Add(paFSI);
				});	
            }
        }

       #region OVERRIDDEN METHODS
        //navbar children are filled in along with the children in RefreshChildren
        public override void RefreshNavbarChildren()
        {
        }

        /// <summary>
        /// Unlike the other photo FSIPhoto subclasses which override the this function to stop the overwriting of the old ThumbnailCacheManager
        /// Our PhotoDB thumbnail caches aren't generated the same way. They come from the Database as raw data and need to be converted into 
        /// jpg's.
        /// </summary>
        public override void RefreshChildren()
        {
            // When the database is NotLoaded, this call only starts parsing and leaves the status
            // at Loading. The children are filled on a later call, once the status is Loaded.
            _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;

            if (DeviceDatabaseManager.PhotosDBStatus == IEDeviceDatabaseManager.DatabaseStatus.NotLoaded)
            {
                DeviceDatabaseManager.LoadAndParsePhotos();
            }
            else if (DeviceDatabaseManager.PhotosDBStatus == IEDeviceDatabaseManager.DatabaseStatus.Loaded)
            {
                //delete old data on reload.
                this.ClearChildren_ThreadSafe();

                //add children from database.
                if (DeviceDatabaseManager.PhotoCollection != null)
                {
                    this.AddFSIPhotoChildrenFromIOS5Database();
                }
                else if (DeviceDatabaseManager.ClassicPhotosDatabase != null)
                {
                    this.AddFSIPhotoChildrenFromClassicDatabase();
                }
                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
                _lastRefreshChildrenDate = DateTime.Now;
            }
            else if (DeviceDatabaseManager.PhotosDBStatus == IEDeviceDatabaseManager.DatabaseStatus.FailedToLoad)
            {
                // A failed load still ends as Loaded, but with no children, so the UI stops
                // waiting.
                this.ClearChildren_ThreadSafe();
                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
                _lastRefreshChildrenDate = DateTime.Now;
            }

         
            // Notifications and auto-mount run on every call, including the one that only started
            // loading.
            this.NotifyPropertyChanged("Children");
            this.NotifyPropertyChanged("NavbarChildren");
            iExplorer.Actions.IEMountDevice.HandleAutoMounting();
        }

        public ulong AggregateFileSize
        {
            get
            {
                ulong total = 0;
                // The foreach casts every child to IEFSIPhoto, which assumes the children are only
                // photos. Photos with an unknown or zero size are skipped.
                foreach (IEFSIPhoto ie in this._children)
                {
                    if (ie.FileLength > 0 && ie.FileLength != null)
                        total += (ulong)ie.FileLength;
                }
                return total;
            }
        }


        internal IEFSIPhoto FSIPhotoWithMPPhotoImageInfo(MPPhotoImageInfo photo)
        {
            foreach (IEFSIPhoto child in this._children)
            {
                if (child.Photo == photo)
                    return child;
            }
            return null;
        }

        /// <summary>
        /// returns the photo icon.
        /// </summary>
        internal override iExplorer.IENavbarIconType NavbarIcon
        {
            get { return iExplorer.IENavbarIconType.Photo; }
        }
        /// <summary>
        /// Returns true because you cannot change things on device! (this is photo's only, not audiobooks)
        /// </summary>
        public override bool IsReadOnly()
        {
            return true;
        }

        #region CENTER AREA VIEW TYPES
        //FOR THE Center File display explorer listview:
        internal override IEControlViewType ControlViewType
        {
            get { return IEControlViewType.Explorer; }
        }
        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get { return IECenterAreaViewMode.Explorer; } //so this is a hack for our ui to work, it shouldn't really be this way
        }
        #endregion

        #endregion
        /// <summary>
        /// Only classic photos match, since child._podImageData is null for iOS5 children.
        /// </summary>
        public IEFSIPhoto GetPhotoFSIWithClassicID(uint id)
        {
            //return a reference to the FSI that currently contains the correct pod image data.
            //this is a reference () for the LocalFilePath to be set. Most of the API is the same, but is seriously different otherwise.
            foreach (IEFSIPhoto child in this.Children)
            {
                if (child._podImageData.idNum == id)
                    return child;
            }

            return null;
        }

        //Used to draw the special image .png when the photo thumbnail isn't able to be loaded or
        //is on an iPod Classic and there aren't thumbnails for the full sized files in the database.
        #region special image input properties
        public override string SpecialIconPath
        {
            get
            {
                return "/iExplorer;component/Images/Custom Folder Images/Photos256.png"; ;
            }
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get
            {
                // The static folder icon is always reported as loaded. Assignments are ignored.
                return IESpecialIconStatus.Loaded;
            }
            set { }
        }


        #endregion        
    }//class
}//namespace
