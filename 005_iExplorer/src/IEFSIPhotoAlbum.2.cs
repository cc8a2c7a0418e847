/*
 * Represents one photo album as a read-only node under the photos root. It is backed by either an
 * MPPhotoAlbum or a classic PodImageAlbum, depending on which constructor ran, and IsIOS5Album
 * tells which one is set. RefreshChildren fills the album by asking the parent IEFSIPhotosRoot for
 * its existing photo nodes, matched by MPPhotoImageInfo or by classic numeric ID, and drops any it
 * can't find. The Children getter loads on first access. The display name and navbar icon come
 * from whichever backing album is present.
 */
using System;
using System.Linq;
using System.Collections.ObjectModel;
using IDeviceLibrary;
using iExplorer.Utilities;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Database_Parsing.Photos;

namespace iExplorer
{
    sealed class IEFSIPhotoAlbum : IEFileSystemItem //Either MPPhotoAlbum or PodImageAlbum
    { 
        readonly MPPhotoAlbum _photoAlbum;
        /// <summary>
        /// True when built from an MPPhotoAlbum. Each constructor sets only its own field, so false
        /// means the classic album is the one present.
        /// </summary>
        public bool IsIOS5Album { get { return (_photoAlbum != null); } }

        public readonly bool IsDCIM;
        readonly PodImageAlbum _podImageAlbum; //Classic Photos, from an AlbumList

        internal IEFSIPhotoAlbum(IEFileSystemItem parentFSI, MPPhotoAlbum a)
            : base(parentFSI, FSItemType.PhotoAlbum, null, a.title, true)
        {
            _photoAlbum = a;
        }

        internal IEFSIPhotoAlbum(IEFileSystemItem parentFSI, PodImageAlbum pia) //classic
            : base(parentFSI, FSItemType.PhotoAlbum, null, pia.albumName, true)
        {
            _podImageAlbum = pia;
        }

        public override string MountedRelativePath
        {
            get { return DisplayName; }
        }

        public override string DisplayName
        {
            // The setter discards values; the name is always read from the backing album.
            set
            {
            }

            get
            {
                if (IsIOS5Album)
                {
                    return _photoAlbum.title;
                }
                else
                {
                    return _podImageAlbum.albumName;
                }
            }
        }

        internal IEFSIPhotosRoot ParentPhotosRoot
        {
            get { return ((IEFSIPhotosRoot)this.ParentNode); }
        }

        internal override IEControlViewType ControlViewType
        {
            get { return IEControlViewType.Explorer; }
        }

        private void loadDCIMFilesToChildren() //legacy stuff for Classic photos.  The rest uses the Photos database now
        {
            // Builds the DCIM path from the grandparent's DisplayPath, the node above the photos
            // root, plus "Media/DCIM". It then adds the files inside each subdirectory, one level
            // deep; files directly in DCIM are skipped.
            IEFileSystemItem mediaDirFSI = IEFileSystemItem.GetFileSystemItemWithDisplayPath(MPUtilities.CombineDevicePath(this.ParentNode.ParentNode.DisplayPath, "Media/DCIM"));
            if (mediaDirFSI != null)
            {
                foreach (IEFileSystemItem dirFSI in mediaDirFSI.Children)
                {
                    if (dirFSI.IsDirectory)
                    {
                        foreach (IEFileSystemItem fileFSI in dirFSI.Children)
                        {
                            _children.Add(fileFSI);
                        }
                    }
                }
            }
            else
            {
                // When the DCIM node isn't found, only a console line is written and the list is
                // left unchanged.
                Console.WriteLine("DCIM not found");
            }
        }

        public override void RefreshChildren()
        {
            // Unlike the Children getter, this always reloads: it clears and rebuilds whatever the
            // current status is.
            this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;
            this._children.Clear();

            IEFileSystemItem photofsi;
            if (IsIOS5Album)
            {
                foreach (MPPhotoImageInfo photo in this._photoAlbum.GetPhotoAlbumPhotos())
                {
                    // Photo nodes come from the photos root by lookup, so the album reuses the
                    // root's instances. A null result, such as a photo the root doesn't hold, is
                    // skipped.
                    photofsi = ParentPhotosRoot.FSIPhotoWithMPPhotoImageInfo(photo);
                    if (photofsi != null)
                    {
                        _children.Add(photofsi);
                    }  
                }
            }
            else
            {
                IEFSIPhoto classicPhotofsi;
                // Classic albums list their photos by numeric ID in trackIDs, and each ID is
                // resolved through GetPhotoFSIWithClassicID.
                foreach (uint photoID in this._podImageAlbum.trackIDs)
                {
                    classicPhotofsi = ParentPhotosRoot.GetPhotoFSIWithClassicID(photoID);
                    if (classicPhotofsi != null)
                    {
                        _children.Add(classicPhotofsi);
                    }
                }
            }
            this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
            this._lastRefreshChildrenDate = DateTime.Now;

            // NavbarChildren is also notified, although this node returns null for it.
            this.NotifyPropertyChanged("Children");
            this.NotifyPropertyChanged("NavbarChildren");
        }

        public override ObservableCollection<IEFileSystemItem> Children
        {
            get
            {
                // Loads only from Notloaded; an album that is Loading or Loaded returns the
                // current list.
                if (this._childrenAreLoaded == IEFSIChildrenLoadingStatus.Notloaded)
                {
                    this.RefreshChildren();
                }
                return this._children;
            }
        }

        public override bool IsReadOnly()
        {
            return true;
        }

        public override ObservableCollection<IEFileSystemItem> NavbarChildren
        {
            get
            {
                return null;
            }
        }

        public ulong AggregateFileSize
        {
            get
            {
                ulong total = 0UL;
                // Casts each child to IEFSIPhoto. Null or zero sizes add nothing; for example, 2
                // MB, null and 1 MB give 3 MB.
                foreach (IEFSIPhoto fsi in this._children)
                {
                    if (fsi.FileLength != null && fsi.FileLength > 0)
                    {
                        total += fsi.FileLength.Value;
                    }
                }
                return total;
            }
        }

        internal override IENavbarIconType NavbarIcon
        {
            get {

                if (IsIOS5Album)
                {
                    // Maps album types to icons. Wallpaper, Unknown and any type not listed share
                    // the plain Photo icon, as do all classic albums.
                    switch (_photoAlbum.albumType)
                    {
                        case MPPhotoAlbumType.CameraRoll:
                            return IENavbarIconType.Camera;
                        case MPPhotoAlbumType.Face:
                            return IENavbarIconType.FacePhotoAlbum;
                        case MPPhotoAlbumType.Event:
                            return IENavbarIconType.EventPhotoAlbum;
                        case MPPhotoAlbumType.Generic:
                            return IENavbarIconType.GenericPhotoAlbum;
                        case MPPhotoAlbumType.PhotoStream:
                            return IENavbarIconType.PhotoStream;
                        case MPPhotoAlbumType.RecordedVideos:
                            return IENavbarIconType.RecordedVideos;
                        case MPPhotoAlbumType.Wallpaper:
                            return IENavbarIconType.Photo;

                        case MPPhotoAlbumType.Unknown:
                        default:
                            return IENavbarIconType.Photo;
                    }
                }
                else
                {
                    return IENavbarIconType.Photo;
                }
            }
        }

        public override string SpecialIconPath
        {
            get
            {
                return "/iExplorer;component/Images/Custom Folder Images/Photos256.png";
            }
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get { return IESpecialIconStatus.Loaded; }
            // The setter ignores values, so the icon status stays Loaded.
            set { }
        }     
    }
}
