using System;
using System.IO;
using System.Windows.Media;
using iExplorer.Database_Parsing;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Drawing;
using System.Collections.Generic;
using System.Windows.Threading;
using IDeviceLibrary;
using iExplorer.Database_Parsing.Photos;

namespace iExplorer
{
    //Photos are interesting creatures. The iOS5 parser requires one to manage MPPhotoImageInfo pointers,
    //which have FSIRef variables, so menus etc and therefore is handled in here.

    // on iOS4 and lower the Photos menu is represented as AllItems 
    //so we don't have to go through the pain of managing pointers and FSI's like os4 and 5

	class IEFSIPhoto : IEFileSystemItem
	{
        

        /// <summary>
        /// Exactly one of _podImageData and _photo is set, depending on the constructor used.
        /// IsIOS5Photo tests _photo to tell them apart.
        /// </summary>
        public readonly PodImageData _podImageData; //only used by classic databases (still contains a photo info row pointer though)
        private MPPhotoImageInfo _photo; //only used by IOS5+ databases

        private string _cachedDisplayName;     

        public System.Drawing.Bitmap _bitmapThumbnail;

        internal MPPhotoImageInfo Photo
        {
            get { return _photo; }
            set { _photo = value; }
        }

        public IEFSIPhoto(IEFSIPhotosRoot parentFSI, MPPhotoImageInfo p)
            : base(parentFSI, FSItemType.Photo, true)
        {
            _photo = p;
        }

        public IEFSIPhoto(IEFSIPhotosRoot parentFSI, PodImageData pid)
            : base(parentFSI, FSItemType.Photo, true)
        {
            this._podImageData = pid;
        }

        public bool IsIOS5Photo
        {
            get { return (_photo != null); }
        }

        public override String TypeString 
        {
            get
            {
                String extension = "Image";
                
                // For iOS5 photos the extension comes from the device path. If there is no path, a
                // Photo or Video label is returned directly. Any other type keeps the "Image"
                // default and is uppercased below.
                if (this.Photo != null) // ios 5
                {
                    if (this.Photo._pathOnDevice != null)
                    {
                        extension = IDeviceLibrary.IDPathInfo.UnixGetPathExtension(this.Photo._pathOnDevice);
                        if (extension == null)
                            extension = "";
                    }
                    else switch (this.Photo._photoType)
                    { // old photos
                        case MPPhotoType.Photo:
                            return "Image";
                        case MPPhotoType.Video:
                            return "Video";
                    }
                }
                else if(this._podImageData != null) // ios < 5
                {
                    if (this._podImageData.dcimFilePath != null)
                    {
                        extension = IDeviceLibrary.IDPathInfo.UnixGetPathExtension(this._podImageData.dcimFilePath);
                    }
                    else if (this._podImageData.originalFileName() != null)
                    {
                        extension = IDeviceLibrary.IDPathInfo.UnixGetPathExtension(this._podImageData.originalFileName());
                    }
                    else
                    {
                        return "Image";
                    }
                }
                else return "Image";// ios < 4

                // This turns ".jpg" into "JPG". An empty extension stays empty.
                if (extension == null)
                    extension = "";
                extension = extension.ToUpper().TrimStart(new char[]{'.'});
                return extension;
            }
        }

        public override string MountedRelativePath
        {
            get { return this.DisplayName; }
        }

        internal IEFSIPhotosRoot ParentPhotosRoot  
        {
            get { return (IEFSIPhotosRoot)(this.ParentNode); }
        }

        /// <summary>
        /// Compares raw _cachedDisplayName fields, not DisplayName, so checking siblings does not trigger
        /// their lazy name computation and recursion.
        /// </summary>
        private bool ParentHasChildWithName(string name)
        {
            foreach (IEFileSystemItem fsi in this.ParentNode.Children)
            {
                if (fsi != this && fsi.FSIType == FSItemType.Photo)
                {
                    IEFSIPhoto photo = (IEFSIPhoto)fsi;  
                    if (photo._cachedDisplayName == name)
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Adds the suffix before the extension until the name is unique among sibling photos. For
        /// example, "IMG_1.JPG" becomes "IMG_1 (1).JPG", then "IMG_1 (2).JPG".
        /// </summary>
        private string incrementDisplayNameIfUsed(string origName)
        {
            string newName = origName;

            string fileExtension = iExplorer.Utilities.MPUtilities.getFileExtension(origName);
            string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(origName);
     
            int suffix = 1;
            //does the current parent already have a image with the same file name? If so add (1) to the end until we find one that isn't used.
            IEFileSystemItem collision = this.ParentNode.ChildWithDisplayName(newName);
            while (this.ParentHasChildWithName(newName))
            {
                newName = Path.ChangeExtension(String.Format("{0} ({1})", fileNameWithoutExtension, suffix.ToString()), fileExtension);
                suffix++;
            }
            return newName;
        }

        /// <summary>
        /// Returns the IEFSI's display name.
        /// </summary>
        public override string DisplayName
        {
            get 
            {               
                // The name is computed once and cached, so the de-duplication suffix stays fixed
                // after the first read, even if siblings change later.
                if (this._cachedDisplayName == null)
                {
                    if (this.IsIOS5Photo)
                    {
                        //get the display filename from the filepath because apple lies to us.
                        if (this._photo._pathOnDevice != null)
                            _cachedDisplayName = Path.GetFileName(this._photo._pathOnDevice.Replace(":","\\").Replace("/","\\"));

                        //if that fails we get it from the database
                        if (this._cachedDisplayName == null || this._cachedDisplayName.Length == 0)
                        {
                            //if we don't have the data, use the title
                            _cachedDisplayName = this._photo._title;
                        }
                    }
                    else if(this._podImageData != null) 
                    { 
                        //iOS3 and iOS4 photos without DCIM files... a little hacky.
                        this._cachedDisplayName = this._podImageData.originalFileName();

                        //If we didn't find an originalFileName, use the creation time to create an IMG name.
                        if (this._cachedDisplayName == null)
                        {
                            this._cachedDisplayName = this._podImageData.fileSaveName();
                        }
                    }

                    // Every branch can leave the name null, so this fallback makes sure a name is
                    // always returned.
                    if (this._cachedDisplayName == null)
                    {
                        this._cachedDisplayName = "Unnamed Photo";
                    }

                    this._cachedDisplayName = this.incrementDisplayNameIfUsed(this._cachedDisplayName);
                }

                return this._cachedDisplayName;
            }

            // The setter ignores any value, so photo names cannot be renamed.
            set
            {
            }
        }

        public override DateTime? DateModified
        {
            get { 
                if(this.IsIOS5Photo)
                {  
                    return this._photo._dateCreated;
                }
                else if(this._podImageData != null) 
                {                    
                    return this._podImageData.digitaizedDate;
                }
                return null;
            }
        }

        /// <summary>
        /// The classic branch assumes _podImageData is set whenever _photo is null.
        /// </summary>
        public DateTime? DateAdded
        {
            get
            {
                if (this.IsIOS5Photo)
                {
                    return this._photo._dateCreated;
                }

                //for classic:
                return this._podImageData.originalDate;
            }
        }

        /// <summary>
        /// For iOS5 photos the size comes from the referenced file item, and it is null when there
        /// is none. Classic photos report the size recorded in the database.
        /// </summary>
        public override ulong? FileLength
        {
            get {
                if(this.IsIOS5Photo)
                {
                    if (this._photo.FSIRef != null)
                        return this._photo.FSIRef.FileLength;
                    else
                        return null;
                }
                else if(this._podImageData != null)
                {
                    return (ulong)this._podImageData.sizeOfOriginal;
                }
                return null;
            }
        }

        #region CENTER AREA VIEW TYPES
        //FOR THE Center File display explorer listview:

        //Photos use the explorer mode in order to get unix paths! 
        //ouch!
        //Show what mode we want when selected.
        public override IECenterAreaViewMode CenterAreaViewMode
        //so this is a hack for our ui to work, it shouldn't really be this way
        {
            get { return IECenterAreaViewMode.Explorer; }
        }

        ///Misc Properties:
        /// <summary>
        /// Returns true because you cannot change things on device! (You can delete photo, but not with these Resource files)
        /// </summary>
        public override bool IsReadOnly()
        {
            return true;
        }
        #endregion

        /// <summary>
        /// Items with no backing file reference report themselves as loaded, so callers never wait
        /// on a cache that will not fill.
        /// </summary>
        public override bool CachedFilePathIsLoaded
        {
            get
            {
                if (this.IsIOS5Photo == false || this._photo.FSIRef == null)
                    return true;

                return this._photo.FSIRef.CachedFilePathIsLoaded;
            }
        }

        public override string CachedFilePath
        {
            get {
                if (this.IsIOS5Photo)
                {
                    if (this._photo.FSIRef != null)
                        return this._photo.FSIRef.CachedFilePath;
                    return null;
                }
                else
                {
                    return this._podImageData.getCachedFilePath();
                }
            }
        }

        //the mystical all seeing drag and drop menu  
        //For the record, the _photo.FSIRef sometimes does not exist (ipods).        
        public override void Action_ExportToDestination(string targetPath)
        {
            IELocalFSI localFSI = new IELocalFSI(null, targetPath, true, false);
            iExplorer.Actions.IEAction.AddCopyPhotoActionWithSourceFSI(this, localFSI);
        }

        /// <summary>
        /// Both byte accessors go straight to the file reference, so they need an iOS5 photo with a
        /// non-null FSIRef.
        /// </summary>
        public override byte[] ReadBytes(long dataOffset, int dataLength)
        {
            return _photo.FSIRef.ReadBytes(dataOffset, dataLength);
        }

        public override int WriteBytes(long dataOffset, byte[] buffer)
        {
            return _photo.FSIRef.WriteBytes(dataOffset, buffer);
        }

        public override List<IEPreviewDetailsBindingItem> GetPreviewDetailsBindingItems()
        {
            List<IEPreviewDetailsBindingItem> items = base.GetPreviewDetailsBindingItems();

            if (_photo != null && _photo._height > 0 && _photo._width > 0)
            {
                items.Add(new IEPreviewDetailsBindingItem("Resolution:", _photo._width.ToString() + " x " + _photo._height.ToString()));
            }

            return items;
        }

        /// <summary>
        /// this is a super hacked, and differently 'overloaded' verison of the regular IEFSI CreateThumbnail, 
        /// but since we don't store any local files, we don't want to have to maintain circular pointers between
        /// the _photo and itself, it gets confusing to manage. The PhotosDatabase can always recreate one, (and does
        /// on startup, so it will already have them cached. So when we recurse on the IEFSI and root has no children thumbnails,
        /// we fill them with the photo._FSI.DisplayImage object which will already be iniailized.
        /// </summary>
        public override void CreateThumbnail()
        {
            if (this.IsIOS5Photo)
            {
                if (this._photo.FSIRef != null)
                    _photo.FSIRef.CreateThumbnail();
            }
            else
            {
                _bitmapThumbnail = _podImageData.getImageForImageData(true);
                _specialIconStatus = IESpecialIconStatus.Loaded;
            }
        
        }

        public override void WriteStream(Stream stream)
        {
        }

        public override iExplorer.File_System_Item.DragAndDrop.ReadableIStream OpenIStreamForRead()
        {
            // When the app is not registered, the registration dialog is shown modally on the UI
            // thread and no stream is returned. A window is opened first if none exists.
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                if (IEMainWindow.ActiveWindow == null)
                {
                    IEMainWindow.OpenNewWindow();
                }

                IEMainWindow.ActiveWindow.Dispatcher.Invoke(
                    (Action)(() =>
                    {
                        IERegisterWindowDialog regWin = new IERegisterWindowDialog();
                        regWin.ShowModal();
                    })
               );

                return null;
            }

            // An iOS5 photo whose FSIRef has some other type falls through and returns null.
            if (this.IsIOS5Photo && this._photo.FSIRef != null) //if its OS5, get the FSI ref path
            {
                if (this._photo.FSIRef.FSIType == FSItemType.DevicePath)
                {
                    return new iExplorer.File_System_Item.DragAndDrop.DevicePathIStream(this._photo.FSIRef as IEDevicePathFSI);
                }
                else if (this._photo.FSIRef.FSIType == FSItemType.LocalPath)
                {
                    return new iExplorer.File_System_Item.DragAndDrop.LocalPathIStream(this._photo.FSIRef as IELocalFSI);
                }
            }
            else    //otherwise use the cached image path
            {
                string cachedPath = this.CachedFilePath;

                if (cachedPath != null)
                {
                    return new iExplorer.File_System_Item.DragAndDrop.LocalPathIStream(cachedPath);
                }
            }
            return null;
        }

        public override ImageSource DisplayImage
        {
            get
            {
                // Videos always show the QuickTime icon, loaded once and then reused through
                // SpecialImage.
                if (this._photo != null && this._photo._photoType == MPPhotoType.Video)
                {
                    if (this._specialIconStatus != IESpecialIconStatus.Loaded)
                    {
                        this.SpecialImage = new System.Windows.Media.Imaging.BitmapImage(new Uri("pack://application:,,,/Images/quicktime-icon.png"));
                        this._specialIconStatus = IESpecialIconStatus.Loaded;
                    }
                    return this.SpecialImage;
                }
                return base.DisplayImage;
            }
            set
            {
                base.DisplayImage = value;
            }
        }

        #region special image input properties
        /// <summary>
        /// For iOS5 photos the special icon properties read and write the referenced file item.
        /// Without one, reads return null or NotAvailable and writes are dropped.
        /// </summary>
        public override ImageSource SpecialImage
        {
            get
            {
                if (this.IsIOS5Photo)
                {
                    if (this._photo.FSIRef != null)
                        return this._photo.FSIRef.SpecialImage;
                    return null;
                }
                return base.SpecialImage;
            }
            set
            {
                if (this.IsIOS5Photo)
                {
                    if (this._photo.FSIRef != null)
                        this._photo.FSIRef.SpecialImage = value;
                }
                else
                {
                    base.SpecialImage = value;
                }
            }
        }

        public override string SpecialIconPath
        {
            get
            {
                if (this.IsIOS5Photo)
                {
                    if (this._photo.FSIRef != null)
                        return this._photo.FSIRef.SpecialIconPath;

                    return null;
                }
                return base.SpecialIconPath;
            }
        }

        public override bool HandlesContextMenu_ExportToDestination
        {
            get { return true; }
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get
            {
                if (this.IsIOS5Photo)
                {
                    if (this._photo.FSIRef != null)
                        return this._photo.FSIRef.SpecialIconStatus;
                    return IESpecialIconStatus.NotAvailable;
                }
                return base.SpecialIconStatus;
            }
            set
            {
                if (this.IsIOS5Photo)
                {
                    if (this._photo.FSIRef != null)
                        this._photo.FSIRef.SpecialIconStatus = value;
                }

                else
                {
                    base.SpecialIconStatus = value;
                }
            }
        }
        #endregion
       
        
    }//class
}//namespace
