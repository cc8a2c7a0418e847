using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.IO;
using Forms = System.Windows.Forms;

using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// A bottombar that appears in the Photos section of the explorer view.
    /// Provides exporting functionality and some photo stats.
    /// </summary>
    internal partial class ExplorerPhotosVideosBottomBar : UserControl
    {
        
        IEFileSystemItem _currentFSI;
        /// <summary>
        /// Both flags are set in the constructor and are never null after it, which the (bool)
        /// casts below rely on.
        /// </summary>
        bool? _isRoot; 
        bool? _isAlbum;

        /// <summary>
        /// A bottombar that appears in the Photos section of the explorer view.
        /// Provides exporting functionality and some photo stats.
        /// </summary>
        /// <param name="fsi"><see cref="IEFileSystemItem"/> for the Photos root or a selected album</param>
        public ExplorerPhotosVideosBottomBar(IEFileSystemItem fsi)
        {
            InitializeComponent();

            // fsi is dereferenced immediately, so it must not be null.
            _currentFSI = fsi;
            _isRoot = _currentFSI.FSIType == FSItemType.PhotosRoot;
            _isAlbum = _currentFSI.FSIType == FSItemType.PhotoAlbum;
            this.btn_ExportAlbum.IsEnabled = (bool)_isAlbum;

            if (_isAlbum == true)
            {
                this.btn_ExportAlbum.Visibility = System.Windows.Visibility.Visible;
                string newLabel = string.Format("Export {0}...", fsi.DisplayName);
                this.btn_ExportAlbum.Content = newLabel;
                // Rough width of about 6 px per character plus 20 px padding. For example, "Export
                // Trip..." has 14 characters and gives 104.
                this.btn_ExportAlbum.Width = newLabel.Length * 6 + 20;
            }
            else
            {
                this.btn_ExportAlbum.Visibility = System.Windows.Visibility.Collapsed;
            }

            // Stats are filled only here, so the label reflects the children as loaded when the
            // bar is built.
            GetBottomBarPhotoStats();
        }

        #region Event Handlers    
        /// <summary>
        /// Creates a local list of albums and photos, and passes it along to copy
        /// </summary>
        void btn_ExportAll_Click(object sender, RoutedEventArgs e)
        {
            // Unregistered users get the registration dialog, and nothing is exported.
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                var regWind = new IERegisterWindowDialog();
                regWind.ShowModal();
                return;
            }

            List<IEFileSystemItem> albums = new List<IEFileSystemItem>();
            List<IEFileSystemItem> loosePhotos = new List<IEFileSystemItem>();

            // At the root, Children holds the photos and NavbarChildren holds the folders
            // (categories, albums). Any other item is an album somewhere under the root.
            if (_isRoot == true) //get all of the children, albums or just loose photos
            {
                foreach (IEFileSystemItem fsi in _currentFSI.Children)
                    loosePhotos.Add(fsi);
                foreach (IEFileSystemItem album in _currentFSI.NavbarChildren)
                    albums.Add(album);
            }
            else //get all of the children of the root | albums/photos
            {
                var photosRoot = _currentFSI.NearestAncestorOfType(FSItemType.PhotosRoot);
                foreach (IEFileSystemItem fsi in photosRoot.Children)
                    loosePhotos.Add(fsi);
                foreach (IEFileSystemItem album in photosRoot.NavbarChildren)
                    albums.Add(album);
            }

            // Photos that belong to an album, and the root's folders (also among its children),
            // are dropped here so each one is exported once, into its album folder.
            for (int i = 0; i < loosePhotos.Count; i++) //filter our photos that are in albums
            {
                IEFileSystemItem photo = loosePhotos[i];
                foreach (IEFileSystemItem album in albums)
                {
                    if (album == photo || album.Children.Contains(photo))
                    {
                        loosePhotos.RemoveAt(i);
                        // RemoveAt shifts the next photo into index i, so i is stepped back to
                        // check it. The break stops the album search once the photo is removed.
                        i--;
                        break;
                    }
                }
            }

            CopyAlbums(albums, loosePhotos);
        }

        /// <summary>
        /// Exports the selected items from the file listing, then calls a handful
        /// of methods to determine what and where to save to disk.
        /// Initializes a list that is sent to a copying method.
        /// </summary>
        void btn_ExportSelected_Click(object sender, RoutedEventArgs e)
        {
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                var regWind = new IERegisterWindowDialog();
                regWind.ShowModal();
                return;
            }

            // With nothing selected, no dialog is shown and nothing is exported.
            if (MainTabControl.SharedInstance.ExplorerControl.iEExplorerDetailsControl1.iEFileSystemItemListView.SelectedItems.Count > 0)
            {
                var tempList = new List<IEFileSystemItem>();
                foreach (IEFileSystemItem selectedItem in MainTabControl.SharedInstance.ExplorerControl.iEExplorerDetailsControl1.iEFileSystemItemListView.SelectedItems)
                    tempList.Add(selectedItem);

                CopyItems(tempList, "Photos");
            }
        }

        /// <summary>
        /// Builds a list of selected items and passes them off to Copying.
        /// </summary>
        void btn_ExportAlbum_Click(object sender, RoutedEventArgs e)
        {
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                var regWind = new IERegisterWindowDialog();
                regWind.ShowModal();
                return;
            }

            // An empty album shows no dialog.
            if (this._currentFSI != null && this._currentFSI.Children.Count > 0)
            {
                var tempList = new List<IEFileSystemItem>();
                foreach (IEFileSystemItem child in this._currentFSI.Children)
                    tempList.Add(child);
                CopyItems(tempList, this._currentFSI.DisplayName);
            }
        }
        #endregion


        #region Private Methods
        /// <summary>
        /// Copies a list of items to a folder that the user is prompted to browse for.
        /// </summary>
        /// <param name="list">items to copy</param>
        private void CopyItems(List<IEFileSystemItem> list, string folderName)
        {
            Forms.FolderBrowserDialog saveDialog = new Forms.FolderBrowserDialog();

            saveDialog.Description = "Select the destination folder for exporting.";
            saveDialog.ShowNewFolderButton = true;

            // If the dialog is cancelled, nothing is written.
            Forms.DialogResult dialogResult = saveDialog.ShowDialog();
            if (dialogResult == Forms.DialogResult.OK)
            {
                string savePath = saveDialog.SelectedPath;

                if (!File.Exists(savePath))
                    Directory.CreateDirectory(savePath);

                foreach (IEFileSystemItem item in list)
                    item.Action_ExportToDestination(savePath);
            }
        }

        /// <summary>
        /// Copies a list of albums to a folder that the user is prompted to browse for.
        /// </summary>
        private void CopyAlbums(List<IEFileSystemItem> albums, List<IEFileSystemItem> loosePhotos)
        {
            Forms.FolderBrowserDialog saveDialog = new Forms.FolderBrowserDialog();

            saveDialog.Description = "Select the base destination folder for exporting.";
            saveDialog.ShowNewFolderButton = true;

            Forms.DialogResult dialogResult = saveDialog.ShowDialog();
            if (dialogResult == Forms.DialogResult.OK)
            {
                // Everything goes under an "iExplorer Exported" subfolder of the chosen folder.
                string savePath = Path.Combine(saveDialog.SelectedPath, "iExplorer Exported");

                if (!File.Exists(savePath))
                    Directory.CreateDirectory(savePath);

                string cleansedFileName;
                string newSavePath;

                foreach (IEFileSystemItem album in albums)
                {
                    // Album names can contain characters that are not allowed in paths, so the
                    // name is converted before it is used as a folder name.
                    cleansedFileName = MPUtilities.DummyizeInvalidFileChars(album.DisplayName);
                    newSavePath = Path.Combine(savePath, cleansedFileName);
                    // Items are exported into the path this returns, not the one built above.
                    newSavePath = MPUtilities.CreateAndIncrementFolder(newSavePath);

                    // A folder not opened yet is listed first, off the UI thread (its load's navbar
                    // refresh waits on that thread), so its items are exported too.
                    var albumSavePath = newSavePath;
                    System.Threading.Tasks.Task.Run(() =>
                    {
                        album.LoadChildrenTask?.StartAndWait(false);
                        foreach (IEFileSystemItem item in album.Children)
                            item.Action_ExportToDestination(albumSavePath);
                    });
                }

                // Loose photos go into the base folder, beside the album folders.
                foreach (IEFileSystemItem item in loosePhotos)
                    item.Action_ExportToDestination(savePath);
                
            }
        }

        /// <summary>
        /// Fills the photo statistics in the bottombar
        /// </summary>
        private void GetBottomBarPhotoStats()
        {
            ulong totalSizes = 0;
            int itemCount = 0;

            // If children are not loaded yet, the count stays 0 and the label is left blank.
            if (this._currentFSI._childrenAreLoaded == IEFSIChildrenLoadingStatus.Loaded)
            {
                // Every non-root item is treated as an album (the older or the newer album item).
                if ((bool)this._isRoot)
                {
                    IEFSIPhotosRoot root = (IEFSIPhotosRoot)this._currentFSI;
                    itemCount = root.Children.Count;
                    totalSizes = (ulong)(root.AggregateFileSize?.Bytes ?? 0);
                }
                else //is album | no other options right now
                {
                    IEFileSystemItem album = this._currentFSI;
                    itemCount = album.Children.Count;
                    totalSizes = (ulong)(album.AggregateFileSize?.Bytes ?? 0);
                }
            }
            
            // An empty label is shown instead of "0 item(s)".
            if (itemCount > 0)
                this.lbl_PhotoStats.Content = itemCount + " item(s), " + MPUtilities.getFileLengthString(totalSizes) + " total";
            else
                this.lbl_PhotoStats.Content = "";
        }

        #endregion
    }
}
