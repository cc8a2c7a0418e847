/*
 * Provides the top Photos node for a device or a backup, and owns the photo database reader used
 * beneath it. Loading children verifies the database and builds one category item per entry in
 * CategoryFSI.PhotosCategoryTypes. When no source is ready, no children are returned and the error
 * content offers to open the DCIM folder instead. Paths are resolved one segment at a time,
 * without regard to case.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Humanizer.Bytes;
using iExplorer.Database_Parsing.Photos;
using iExplorer.File_System_Item;
using iExplorer.File_System_Item.Photos;
using iExplorer.File_System_Item.Photos.FSIs;
using iExplorer.Properties;
using iExplorer.Utilities;
using System.Web;

namespace iExplorer
{
    public class IEFSIPhotosRoot : FileSystemItem
    {
        // db reader cannot be local, since the lifetime of folder items is supposed to persist as long as the tree does
        public PhotoDbReader DbReader { get; }

        public IEFSIPhotosRoot(IEDeviceRootFSI parentDeviceFSI)
            : base(parentDeviceFSI, FSItemType.PhotosRoot, null, "Photos", true)
        {
            DbReader = new PhotoDbReader(DeviceRootFSI);
        }

        /// <summary>
        /// Named "Photos (in Backup)" when the backup has a device root, and just "Photos" when it
        /// does not.
        /// </summary>
        public IEFSIPhotosRoot(IEBackupFSI parentBackupFSI)
            : base(parentBackupFSI, FSItemType.PhotosRoot, null, parentBackupFSI.DeviceRootFSI == null ? "Photos" : "Photos (in Backup)", true)
        {
            DbReader = new PhotoDbReader(parentBackupFSI);
        }


        public override string MountedRelativePath          => DisplayName;
        public override bool IsMountable                    => true;


        public override ErrorDisplayContent LoadErrorDisplayContent => new ErrorDisplayContent
        {
            Title = "No photos found",
            FallbackMessage = "The photos database is either missing or unreadable.",
            ButtonText = "View Photos in DCIM Folder",
            ButtonAction = () =>
            {
                // Looks up the DCIM folder through the database reader and opens it; nothing
                // happens if the folder is not found.
                var dcimFolder = DbReader.GetChildWithPath("DCIM");
                dcimFolder?.ActivateDirectory(false);
            }
        };

        /// <summary>
        /// Returns a list of Category items under photos.
        /// </summary>
        internal override List<FileSystemItem> _RefreshChildren()
        {
            var backup = DbReader.BackupRootFSI;

            // Returns null when there is no device and the backup is missing or not ready; either
            // a ready backup or a device is enough to go on.
            if ((backup == null || backup.Backup?.BackupIsReady != true) && DbReader.DeviceRootFSI == null)
                return null;

            DbReader.VerifyDatabase();

            return CategoryFSI.PhotosCategoryTypes.Select(x => new CategoryFSI(this, x)).Cast<FileSystemItem>().ToList();
        }


        public override ByteSize? AggregateFileSize => null;

        public IEFSIPhoto FSIPhotoWithMPPhotoImageInfo(MPPhotoImageInfo photo)
        {
            // First throws InvalidOperationException when no child photo holds the given record.
            return Children.First(x => (x as IEFSIPhoto)?.Photo == photo) as IEFSIPhoto;
        }


        public override NavbarIconType NavbarIcon => NavbarIconType.PhotosRoot;

        public override bool IsReadOnly => true;

        public override IEControlViewType ControlViewType => IEControlViewType.Explorer;
        public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.Explorer;



        public IEFSIPhoto GetPhotoFSIWithClassicID(uint id)
        {
            // Matches classic photos by their database ID number and, like the lookup above,
            // throws when nothing matches.
            return Children.First(x => ((x as IEFSIPhoto)?._podImageData.idNum == id)) as IEFSIPhoto;
        }

        public override Bitmap SpecialIcon => Resources.Photos256;
        public override IESpecialIconStatus SpecialIconStatus => IESpecialIconStatus.Loaded;


        public override FileSystemItem ChildWithPath(string displayPath)
        {
            // let's not bother with parsing this shitty user-supplied path...
            var split = displayPath.Split('/').Compact().ToList();
            if (split.Count == 0)
                return this;

            // Children are loaded first so the lookup can see them.
            LoadChildrenTask?.StartAndWait(false);

            // The first segment is matched without regard to case, against navbar children and
            // then children. The rest of the path is passed on, so "a/b/c" finds child "A" and
            // asks it for "b/c". An unmatched segment gives null.
            var current = NavbarChildren.FirstOrDefault(x => x.DisplayName.Equals(split[0], StringComparison.OrdinalIgnoreCase)) ??
                          this.Children.FirstOrDefault(x => x.DisplayName.Equals(split[0], StringComparison.OrdinalIgnoreCase));

            if (split.Count == 1)
                return current;

            if (current == null)
                return null;

            return current.ChildWithPath(split.RemoveIndex(0).Join("/"));
        }
        public override bool HandlesContextMenu_ExportToDestination => true;
    }
}
