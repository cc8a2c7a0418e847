/*
 * Shows one device's bookmarks as a tree node whose children come from the saved bookmark paths,
 * not from the file system. RefreshChildren resolves each saved path against the device's display
 * path and wraps each item it finds in an IEBookmarkFSI. Adding and removing children go to the
 * IEBookmarks store rather than to the child list. Every instance is kept in a static list, which
 * FSIIsBookmark searches to tell whether an item appears under any device's bookmarks. Dropping a
 * device path or a backup path on this node is treated as a request to create a bookmark.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

using iExplorer.Utilities;
using iExplorer.Properties;

namespace iExplorer
{
    class IEFSIBookmarksRoot : IEFileSystemItem
    {
        /// <summary>
        /// Shared by all devices; each constructor appends to it, and nothing in this class removes
        /// entries.
        /// </summary>
        public static List<IEFSIBookmarksRoot> _allInstances;
        
        public IEFSIBookmarksRoot(IEDeviceRootFSI devRootFSI)
            : base(devRootFSI, FSItemType.AddressBookRoot, null, "Bookmarks", readOnly:true)
        {
            if (_allInstances == null) _allInstances = new List<IEFSIBookmarksRoot>();
            _allInstances.Add(this);
        }
        
        public IEDeviceRootFSI DeviceRootFSI {
            get { return (IEDeviceRootFSI)ParentNode; }
        }
        
        public static bool FSIIsBookmark(IEFileSystemItem fsi)
        {
            if (_allInstances != null) {
                foreach (var bmRoot in _allInstances) {
                    // Compares against the bookmark wrappers in each root's Children, so it
                    // answers true only for those wrapper objects.
                    if (bmRoot.Children.Contains(fsi)) return true;
                }
            }
            return false;
        }
        
        override internal IENavbarIconType NavbarIcon { get { return IENavbarIconType.Bookmark; } }
        
        /// <summary>
        /// Returns false even though the base constructor is given readOnly:true.
        /// </summary>
        override public bool IsReadOnly() { return false; }
        
        #region Children
        public static IEFileSystemItem getFSIWithFullPathAndDevice(IEDeviceRootFSI deviceFSI, String fullBMPath)
        {
            // The bookmark path is appended to the device's display path, e.g. bookmark "/DCIM"
            // under device "My Phone" gives "My Phone/DCIM", which is then looked up by display
            // path.
            String fullDisplayPath = MPUtilities.CombineDevicePath(deviceFSI.DisplayPath, fullBMPath);
            return IEFileSystemItem.GetFileSystemItemWithDisplayPath(fullDisplayPath);
        }

        override public void RefreshChildren()
        {
            lock (_children) {
                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;

                IEMainWindow.InvokeOnActiveOrNow(true, () => {
                    _children.Clear();
                    var bookmarkPaths = IEBookmarks.GetSavedDeviceBookmarkPaths();
                    foreach (var bookmarkPath in bookmarkPaths) {
                        var fsi = getFSIWithFullPathAndDevice(ParentNode as IEDeviceRootFSI, bookmarkPath);
                        // Bookmarks whose path no longer resolves to an item are skipped rather
                        // than shown.
                        if (fsi != null) {
                            var newBookmarkedFSI = new IEBookmarkFSI(this, fsi);
                            _children.Add( newBookmarkedFSI );
                        }
                    }
                });
            }
            // Unlike the lock-protected rebuild above, the navbar refresh and the status update
            // run after the lock is released.
            RefreshNavbarChildren();
            _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
            _lastRefreshChildrenDate = DateTime.Now;
        }

        /// <summary>
        /// The navbar and the content view share one collection, so the bookmarks appear
        /// identically in both.
        /// </summary>
        override public ObservableCollection<IEFileSystemItem> NavbarChildren { get { return Children; } }
        #endregion

        override public void AddChildNode(IEFileSystemItem thisChild)
        {
            // The child is not added to _children here; it is saved as a bookmark and shows up at
            // the next RefreshChildren. The node is expanded so the user sees it.
            IEBookmarks.AddDeviceBookmark(thisChild);
            IsExpandedInNavbar = true;
        }

        override public void RemoveChildNode(IEFileSystemItem thisChild)
        {
            IEBookmarks.RemoveDeviceBookmark(thisChild);
        }

        #region Drag and drop support to CreateBookmark
        // AcceptsDrop, GetTransferActionTypeWithFSI
        override internal bool AcceptsDrop { get { return true; } }

        override internal IETransferActionType GetTransferActionTypeWithFSI(IEFileSystemItem fsi, bool wantsCopy)
        {
            // Only device paths and backup paths can become bookmarks; any other dragged item gets
            // Nothing.
            return (fsi.FSIType == FSItemType.DevicePath || fsi.FSIType == FSItemType.DeviceBackupPath)
                ? IETransferActionType.CreateBookmark
                : IETransferActionType.Nothing;
        }
        #endregion
        
        #region Handle context menu
        override public ContextMenu ContextMenu {
            get {
                // A new menu is built on each access.
                ContextMenu contextMenu = new ContextMenu();
                
                // Restore Default Bookmarks
                MenuItem mi_restoreBookmarks = new MenuItem();
                mi_restoreBookmarks.Header = "Restore Default Bookmarks";
                mi_restoreBookmarks.Click += new RoutedEventHandler(mi_RestoreDefaultBookmarks_Click);
                contextMenu.Items.Add(mi_restoreBookmarks);

                return contextMenu;
            }
        }
        
        public static void mi_RestoreDefaultBookmarks_Click(Object sender, RoutedEventArgs e)
        {
            MessageBoxResult msgBoxResult = MessageBox.Show
                                ("Are you sure you want to restore all the bookmarks to the default settings?  This action cannot be undone.",
                                "Confirm Restore Bookmarks", MessageBoxButton.OKCancel);

            // Restoring happens only on OK; Cancel or closing the box leaves the bookmarks
            // unchanged.
            if (msgBoxResult == MessageBoxResult.OK) {
                IEBookmarks.RestoreDefaultBookmarks();
            }
        }
        #endregion
    }
}
