namespace iExplorer
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;

    /// <summary>
    /// Represents the local root of the file system.
    /// </summary>
    class IELocalRootFSI : IEFileSystemItem
    {
        #region Class Variables

        /// <summary>
        /// Set by the constructor, so it refers to the most recently constructed local root.
        /// </summary>
        public static IELocalRootFSI SharedInstance;

        #endregion
        #region Init methods

        public IELocalRootFSI(IEFileSystemItem parent)
            : base(parent, FSItemType.LocalRoot, true)
        {
            SharedInstance = this;
            _fileOrFolder = IEFileSystemItemFolderOrFile.Folder;

            // The collections are created on the UI thread, since they are bound to the view. The
            // dummy child stands in for unloaded content until RefreshChildren replaces it.
            IEMainWindow.InvokeOnActiveOrNow(true, () =>
            {
                this._navbarChildren = new ObservableCollection<IEFileSystemItem>();
                this._children = new ObservableCollection<IEFileSystemItem>();
                IEFSIDummy d = new IEFSIDummy(this);
                this._navbarChildren.Add(d);
                this._children.Add(d);
            });

            this._displayName = "Computer";

            IEPathControl.AddLocalRootFSI(this);
        }
        #endregion
        #region IEFileSystemItem methods
        /// <summary>
        /// generates the list of IEFSI which are /children
        /// </summary>
        public override void RefreshChildren()
        {
            // Holding the children lock across clear and reload keeps another refresh from
            // interleaving and mixing two sets of bookmark children.
            lock (_children)
            {
                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;

                //Clear out current children. Don't use removeAll because the menu needs to keep its pointer.
                this.ClearChildren_ThreadSafe();

                // A null list means no saved bookmarks, and the root is left empty but still
                // marked Loaded.
                List<string> bookmarkPaths = IEBookmarks.GetSavedLocalBookmarkPaths();
                if (bookmarkPaths != null)
                {
                    foreach (string bookmarkPath in bookmarkPaths)
                    {
                        // Each bookmark path becomes a child of this root, so this root holds only
                        // bookmarked folders and never drive listings.
                        IELocalFSI child = new IELocalFSI(this, bookmarkPath, true, true);
                        this.AddChildNode_ThreadSafe(child);
                    }
                }
                this.RefreshNavbarChildren();

                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
                _lastRefreshChildrenDate = DateTime.Now;
            }
        }

        /// <summary>
        /// Always returns yes for LocalRoot.
        /// </summary>
        /// <returns>true</returns>
        public override bool IsReadOnly()
        {
            return true;
        }
        /// <summary>
        /// returns the .Computer icon.
        /// </summary>
        internal override IENavbarIconType NavbarIcon
        {
            get { return IENavbarIconType.InternalDisk; }
        }
        //saves a bookmark with the fullpath of the added IEFSI
        public override void AddChildNode(IEFileSystemItem thisChild)
        {
            IEBookmarks.AddLocalBookmark(thisChild.FullPath);
            this.IsExpandedInNavbar = true;
        }

        /// <summary>
        /// Removes the bookmark with the fullpath of the associated IEFSI.
        /// </summary>
        /// <param name="thisChild"></param>
        public override void RemoveChildNode(IEFileSystemItem thisChild)
        {
            IEBookmarks.RemoveLocalBookmark(thisChild.FullPath);
        }

        internal override bool AcceptsDrop
        {
            get { return true; }
        }

        /// <summary>
        /// Only local paths can be dropped here, and dropping one creates a bookmark. Every other
        /// item type is refused.
        /// </summary>
        internal override IETransferActionType GetTransferActionTypeWithFSI(IEFileSystemItem fsi, bool wantsCopy)
        {
            //a local path can be bookmarked
            if (fsi.FSIType == FSItemType.LocalPath)
            {
                return IETransferActionType.CreateBookmark;
            }

            return IETransferActionType.Nothing;
        }
        #endregion
    }//class
}//namespace
