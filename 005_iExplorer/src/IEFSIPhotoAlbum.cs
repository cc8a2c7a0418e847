/*
 * Represents a device photo album as a read-only folder item, backed by either an MPPhotoAlbum
 * (IsIOS5Album true) or a PodImageAlbum. Which constructor ran decides where the name, the
 * children and the navbar icon come from. Children are resolved through the parent photos root: by
 * photo info for the first model and by classic ID for the second. Any photo the root cannot find
 * is dropped.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using iExplorer.Database_Parsing.Photos;
using iExplorer.File_System_Item;
using System.Drawing;
namespace iExplorer {
    public sealed class IEFSIPhotoAlbum : FileSystemItem {
        private readonly MPPhotoAlbum _photoAlbum;
        public readonly bool IsDCIM;
        private readonly PodImageAlbum _podImageAlbum;

        /// <summary>
        /// Each constructor sets exactly one of the two album fields, and this test chooses the
        /// branch everywhere else.
        /// </summary>
        public bool IsIOS5Album => _photoAlbum != null;
        public IEFSIPhotoAlbum(FileSystemItem parentFSI, MPPhotoAlbum a) : base(parentFSI, FSItemType.PhotoAlbum, null, a.title, true) {
            _photoAlbum = a;
        }
        public IEFSIPhotoAlbum(FileSystemItem parentFSI, PodImageAlbum pia) : base(parentFSI, FSItemType.PhotoAlbum, null, pia.albumName, true) {
            _podImageAlbum = pia;
        }

        public override string MountedRelativePath => DisplayName;

        public override bool IsMountable => true;

        public override string DisplayName
        {
            get
            {
                // The name is read from the backing album each time, so it follows that album's
                // current name.
                if (!IsIOS5Album)
                    return _podImageAlbum.albumName;
                return _photoAlbum.title;
            }
            set
            {
                // A change notification is raised only for a differing value. The name itself
                // still comes from the backing album.
                if (string.Equals(DisplayName, value, StringComparison.Ordinal))
                    return;
                OnPropertyChanged("DisplayName");
            }
        }

        /// <summary>
        /// The cast throws unless the parent is a photos root.
        /// </summary>
        public IEFSIPhotosRoot ParentPhotosRoot => (IEFSIPhotosRoot)ParentNode;

        public override IEControlViewType ControlViewType => IEControlViewType.Explorer;

        private void loadDCIMFilesToChildren()
        {
            var dcimFolder = FileSystemItem.FileSystemItemWithDisplayPath(ParentNode.ParentNode.DisplayPath.UriCombine("Media/DCIM"));
            if (dcimFolder != null)
            {
                foreach (var dcimFSI in dcimFolder.Children.Where(x => x.IsDirectory))
                    foreach (var f in dcimFSI.Children)
                        Children.Add(f);

            }
            else
                System.Console.WriteLine("DCIM not found");

        }

        /// <summary>
        /// A new list is built on each refresh, in the album's own order. Entries the photos root
        /// cannot resolve are skipped rather than added as null.
        /// </summary>
        internal override List<FileSystemItem> _RefreshChildren()
        {
            var children = new List<FileSystemItem>();

            if (IsIOS5Album)
            {
                foreach (var track in _photoAlbum.GetPhotoAlbumPhotos())
                {
                    var fsi = ParentPhotosRoot.FSIPhotoWithMPPhotoImageInfo(track);
                    if (fsi != null)
                        children.Add(fsi);

                }
            }
            else
            {
                foreach (var id in _podImageAlbum.trackIDs)
                {
                    var fsi = ParentPhotosRoot.GetPhotoFSIWithClassicID(id);
                    if (fsi != null)
                        children.Add(fsi);
                }
            }

            return children;
        }

        public override bool IsReadOnly => true;

        /// <summary>
        /// Albums show no navbar children and no expander.
        /// </summary>
        public override List<FileSystemItem> NavbarChildren => null;

        /// <summary>
        /// Sums FileLength over the current children. A child with a null or zero length adds
        /// nothing, because a null nullable comparison is false.
        /// </summary>
        public ulong AggregateFileSize
        {
            get
            {
                var bytes = 0UL;
                foreach (var fsi in Children)
                    if (fsi.FileLength > 0UL)
                        bytes = bytes + fsi.FileLength.Value;

                return bytes;
            }
        }

        public override NavbarIconType NavbarIcon
        {
            get
            {
            // Only the first model carries an album type. The second model, and any type with no
            // case of its own, uses the photo icon.
            if (IsIOS5Album)
            {
                switch (_photoAlbum.albumType)
                {
                    case MPPhotoAlbumType.CameraRoll:
                        return NavbarIconType.Camera;

                    case MPPhotoAlbumType.Face:
                        return NavbarIconType.FacePhotoAlbum;
                    case MPPhotoAlbumType.Event:
                        return NavbarIconType.EventPhotoAlbum;
                    case MPPhotoAlbumType.Generic:
                        return NavbarIconType.GenericPhotoAlbum;
                    case MPPhotoAlbumType.PhotoStream:
                        return NavbarIconType.PhotoStream;
                    case MPPhotoAlbumType.RecordedVideos:
                        return NavbarIconType.RecordedVideos;
                    case MPPhotoAlbumType.Wallpaper:
                        return NavbarIconType.Photo;
                    case MPPhotoAlbumType.Unknown:
                        return NavbarIconType.Photo;
                    default:
                        return NavbarIconType.Photo;
                }
            }
            return NavbarIconType.Photo;
        }
        }

        /// <summary>
        /// Every album uses the same bundled bitmap, so the icon status always reads as loaded. The
        /// setter only raises a notification when given a different status.
        /// </summary>
        public override System.Drawing.Bitmap SpecialIcon => global::iExplorer.Properties.Resources.Photos256;

        public override IESpecialIconStatus SpecialIconStatus { get { return IESpecialIconStatus.Loaded; } set
            {
                if (SpecialIconStatus == value)
                    return;
                OnPropertyChanged("SpecialIconStatus");
            }
        }

        public override bool NavbarExpanderIsVisible => false;
    }
}
