/*
 * A bookmark entry under the bookmarks root that stands in for a directory. It accepts only
 * directory targets and copies the target's display name once, when it is built. Children, refresh
 * date, drop and read-only flags, preview details, navbar selection and the device path are all
 * read from the target on every access. Activating the bookmark, or clicking reveal source,
 * activates the target directory. The bookmark itself returns null for navbar children and false
 * for ToggleBookmarkWillAdd.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Documents;
using Humanizer;

namespace iExplorer
{
    public class IEBookmarkFSI : FileSystemItem
    {
        private readonly FileSystemItem _targetFSI;
        private readonly IEFSIBookmarksRoot _bookmarkRoot;

        public IEBookmarkFSI(IEFSIBookmarksRoot           bmRootFSI,
            FileSystemItem targetFSI)
            : base(bmRootFSI, FSItemType.BookmarkPath, true)
        {
            // A non-directory target is rejected before any field is set, so a constructed
            // bookmark always wraps a directory. A null target fails here too, when IsDirectory is
            // read.
            if (!targetFSI.IsDirectory)
            {
                throw new Exception("Bookmarks must be directories.");
            }

            _bookmarkRoot = bmRootFSI;
            _targetFSI = targetFSI;

            // The name is a copy taken at construction. The other target members below are read
            // live on each access.
            _displayName = targetFSI.DisplayName;
            base.FileOrFolder = IEFileSystemItemFolderOrFile.Folder;
        }

        /// <summary>
        /// Children, refresh time, drop and read-only rules all come from the target, so the
        /// bookmark mirrors the folder instead of holding its own copy. Loading the bookmark loads
        /// the target's bag and then raises the bookmark's own change.
        /// </summary>
        internal override List<FileSystemItem> _RefreshChildren()
        {
            // The target is refreshed in place; null is returned because this item holds no
            // children of its own.
            _targetFSI.RefreshChildren();
            return null;
        }

        public override DateTime? LastRefreshChildrenDate => _targetFSI.LastRefreshChildrenDate;

        public override ConcurrentBag<FileSystemItem> Children => _targetFSI.Children;

        public override List<FileSystemItem> NavbarChildren => null;

        public override bool AcceptsDrop => _targetFSI.AcceptsDrop;

        public override bool IsReadOnly => _targetFSI.IsReadOnly;


        public void mi_RevealSource_Click(object sender, RoutedEventArgs e)
        {
            // This null check never fires for an instance made by the constructor, because a null
            // target already fails at the IsDirectory test.
            _targetFSI?.ActivateDirectory();
        }

        public FileSystemItem TargetFSI => _targetFSI;

        public override string PreviewDetail_Location => TargetFSI.PreviewDetail_Location;

        public override string PreviewDetail_ServiceString => TargetFSI.PreviewDetail_ServiceString;

        public override void ActivateDirectory(bool useNavigationHistory = false)
        {
            TargetFSI.ActivateDirectory(useNavigationHistory);
        }

        public override bool IsSelectedInNavbar => TargetFSI.IsSelectedInNavbar;

        /// <summary>
        /// A bookmark never offers to add itself as a bookmark.
        /// </summary>
        public override bool ToggleBookmarkWillAdd => false;

        public override string PathFromDeviceRoot => TargetFSI.PathFromDeviceRoot;
        

    }
}
