/*
 * Bookmarks are stored both in memory and in the application settings. A bookmark shows up in the
 * tree as a folder that wraps a real directory item. IEBookmarks is a static facade over a private
 * singleton. The singleton is built once from the "LocalBookmarks" and "DeviceBookmarks" settings
 * collections. Each add or remove updates the in-memory list and the settings collection, saves
 * the settings, and then refreshes every bookmark root under the tree root and every navbar, so
 * the bookmark folders rebuild from the new state. IEBookmarkFSI forwards children, refresh date,
 * drop and read-only queries to the item it wraps, and its context menu calls back into
 * IEBookmarks to remove itself.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Web;

namespace iExplorer
{
    class IEBookmarkFSI : IEFileSystemItem
    {
        private readonly IEFileSystemItem _targetFSI;
        private readonly IEFSIBookmarksRoot _bookmarkRoot;

        /// <summary>
        /// Passing a target that is not a directory throws before any field is set.
        /// </summary>
        public IEBookmarkFSI(IEFSIBookmarksRoot bmRootFSI, IEFileSystemItem targetFSI)
            : base(bmRootFSI, FSItemType.BookmarkPath, isFolderAndIsReal: true)
        {
            // Must act as a directory
            if (!targetFSI.IsDirectory)
            {
                throw new Exception("Bookmarks must be directories.");
            }

            _bookmarkRoot = bmRootFSI;
            _targetFSI = targetFSI;

            // Update our Display with the proper name, and make our icon act like a directory
            _displayName = targetFSI.DisplayName;
            _fileOrFolder = IEFileSystemItemFolderOrFile.Folder;
        }

        public override void RefreshChildren()
        {
            _targetFSI.RefreshChildren();
        }

        public override Nullable<DateTime> LastRefreshChildrenDate
        {
            get
            {
                return _targetFSI.LastRefreshChildrenDate;
            }
        }

        public override ObservableCollection<IEFileSystemItem> Children
        {
            get
            {
                // Returns the target's own collection rather than a copy, so this folder and the
                // real directory show the same child items.
                return _targetFSI.Children;
            }
        }

        public override ObservableCollection<IEFileSystemItem> NavbarChildren
        {
            get
            {
                // Returning null keeps the bookmark from expanding its own subtree in the navbar.
                return null;
            }
        }

        internal override bool AcceptsDrop
        {
            get { return _targetFSI.AcceptsDrop; }
        }

        public override bool IsReadOnly()
        {
            return _targetFSI.IsReadOnly();
        }

        public override ContextMenu ContextMenu
        {
            get
            {
                // A new menu and new handlers are built on each read, so no menu state carries
                // over between openings.
                ContextMenu cm = new ContextMenu();

                MenuItem miRmBookmark = new MenuItem();
                miRmBookmark.Header = "Remove Bookmark";
                miRmBookmark.Click += new RoutedEventHandler(mi_RemoveBookmark_Click);
                MenuItem miGoSource = new MenuItem();
                miGoSource.Header = "Reveal Source";
                miGoSource.Click += new RoutedEventHandler(mi_RevealSource_Click);

                cm.Items.Add(miGoSource);
                cm.Items.Add(new Separator());
                cm.Items.Add(miRmBookmark);
                
                return cm;
            }
        }

        public void mi_RevealSource_Click(object sender, RoutedEventArgs e)
        {
            // Selecting the wrapped item moves the active window from the bookmark to the real
            // location.
            IEMainWindow.ActiveWindow.SelectedFSIDirectory = _targetFSI;
        }

        public void mi_RemoveBookmark_Click(object sender, RoutedEventArgs e)
        {
            // The target is passed, not this item, because device bookmarks are stored by the
            // target's path relative to its device root.
            IEBookmarks.RemoveDeviceBookmark(_targetFSI);
        }

        public IEFileSystemItem TargetFSI
        {
            get
            {
                return _targetFSI;
            }
        }
    } // end IEBookmarkFSI


    //
    // Used as a global singleton for interfacing and accessing user bookmarks (including parsing user bookmarks
    //    from the settings file).
    //
    class IEBookmarks
    {
        /// <summary>
        /// Created by the static initializer, so the settings are read on first use of any
        /// IEBookmarks member.
        /// </summary>
        private static IEBookmarks _singleton = new IEBookmarks();

        private const string STR_LOCAL_BOOKMARKS = "LocalBookmarks";
        private const string STR_DEVICE_BOOKMARKS = "DeviceBookmarks";

        /// <summary>
        /// Holds full local paths; the device list holds paths relative to a device root. Neither
        /// list holds duplicates added through the Add methods.
        /// </summary>
        private List<string> _savedLocalBookmarks;
        private List<string> _savedDeviceBookmarks;

        private static void RefreshAllBookmarkRootFSIs()
        {
            // For device children only the bookmark sub-folder is refreshed. Local roots are
            // refreshed whole, which rebuilds their bookmark entries.
            foreach (IEFileSystemItem fsi in IEFileSystemItem.Root.Children)
            {
                if (fsi.FSIType == FSItemType.Device)
                {
                    // The FSIType check is what makes this cast expected to succeed.
                    IEDeviceRootFSI drfsi = fsi as IEDeviceRootFSI;
                    drfsi.FSIBookmarks.RefreshChildren();
                }

                if (fsi.FSIType == FSItemType.LocalRoot)
                {
                    fsi.RefreshChildren();
                }
            }

            // The navbars are refreshed last, after every tree item has rebuilt its children.
            IENavbar.RefreshAllInstances();
        }

        //
        // The set of functions to add bookmarks
        //
        public static void AddLocalBookmark(string path)
        {
            // The in-memory list skips a path it already has; the settings collection below
            // appends without checking.
            if (!_singleton._savedLocalBookmarks.Contains(path))
            {
                _singleton._savedLocalBookmarks.Add(path);
            }

            System.Collections.Specialized.StringCollection sc = iExplorer.Properties.Settings.Default[STR_LOCAL_BOOKMARKS] as System.Collections.Specialized.StringCollection;

            if (sc == null)
            {
                // A missing or non-StringCollection setting starts a new collection, so the first
                // bookmark creates the setting.
                sc = new System.Collections.Specialized.StringCollection();
            }

            if (sc != null)
            {
                sc.Add(path);
                // The collection is assigned back before Save, so a newly created collection is
                // stored too.
                iExplorer.Properties.Settings.Default[STR_LOCAL_BOOKMARKS] = sc;
                iExplorer.Properties.Settings.Default.Save();
            }

            RefreshAllBookmarkRootFSIs();
        }

        private static string ConvertFSIToBookmarkSaveString(IEFileSystemItem devicePathFSI)
        {
            // Cuts the device root's display path off the front, leaving a path that does not
            // depend on the device. For example, root "/Dev" and item "/Dev/Media/DCIM" give
            // "/Media/DCIM".
            IEDeviceRootFSI idrfsi = devicePathFSI.GetDeviceRootFSI();
            string pathToGetToDevice = idrfsi.DisplayPath;
            string deviceSpecificPath = devicePathFSI.DisplayPath;
            // Precondition: the item's DisplayPath must be at least as long as the root's. Only
            // the length is used here, so the prefix text itself is not compared.
            string bookmarkString = deviceSpecificPath.Substring(pathToGetToDevice.Length, deviceSpecificPath.Length - pathToGetToDevice.Length);

            return bookmarkString;        
        }

        public static void AddDeviceBookmark(IEFileSystemItem devicePathFSI)
        {
            // The saved string is the device-relative path, so the same bookmark matches that path
            // on any device.
            string bookmarkString = IEBookmarks.ConvertFSIToBookmarkSaveString(devicePathFSI);
            
            if (!_singleton._savedDeviceBookmarks.Contains(bookmarkString))
            {
                _singleton._savedDeviceBookmarks.Add(bookmarkString);
            }

            System.Collections.Specialized.StringCollection sc = iExplorer.Properties.Settings.Default[STR_DEVICE_BOOKMARKS] as System.Collections.Specialized.StringCollection;

            if (sc == null)
            {
                sc = new System.Collections.Specialized.StringCollection();
            }

            if (sc != null)
            {
                sc.Add(bookmarkString);
                iExplorer.Properties.Settings.Default[STR_DEVICE_BOOKMARKS] = sc;
                iExplorer.Properties.Settings.Default.Save();
            }

            RefreshAllBookmarkRootFSIs();
        } 

        //
        // The set of functions to remove bookmarks
        //
        public static void RemoveLocalBookmark(string path)
        {
            _singleton._savedLocalBookmarks.Remove(path);

            System.Collections.Specialized.StringCollection sc = iExplorer.Properties.Settings.Default[STR_LOCAL_BOOKMARKS] as System.Collections.Specialized.StringCollection;

            // When no settings collection exists there is nothing to remove there, but the tree is
            // still refreshed.
            if (sc != null)
            {
                sc.Remove(path);
                iExplorer.Properties.Settings.Default[STR_LOCAL_BOOKMARKS] = sc;
                iExplorer.Properties.Settings.Default.Save();
            }

            RefreshAllBookmarkRootFSIs();
        }

        public static void RemoveDeviceBookmark(string path)
        {
            // List.Remove deletes only the first match and does nothing if the path is absent.
            _singleton._savedDeviceBookmarks.Remove(path);

            System.Collections.Specialized.StringCollection sc = iExplorer.Properties.Settings.Default[STR_DEVICE_BOOKMARKS] as System.Collections.Specialized.StringCollection;

            if (sc != null)
            {
                sc.Remove(path);
                iExplorer.Properties.Settings.Default[STR_DEVICE_BOOKMARKS] = sc;
                iExplorer.Properties.Settings.Default.Save();
            }

            RefreshAllBookmarkRootFSIs();
        }

        public static void RemoveLocalBookmark(IELocalFSI fsi)
        {
            // Local bookmarks are keyed by the item's FullPath, matching the strings passed to
            // AddLocalBookmark.
            RemoveLocalBookmark(fsi.FullPath);
            RefreshAllBookmarkRootFSIs();
        }

        public static void RemoveDeviceBookmark(IEFileSystemItem devicePathFSI)
        {
            // Converts the item the same way AddDeviceBookmark does, so the removal matches the
            // stored string.
            RemoveDeviceBookmark(IEBookmarks.ConvertFSIToBookmarkSaveString(devicePathFSI));
            RefreshAllBookmarkRootFSIs();
        }

        public static List<string> GetSavedLocalBookmarkPaths()
        {
            // A copy is returned, so callers cannot change the singleton's list.
            List<string> pathCopy = new List<string>(_singleton._savedLocalBookmarks);
            return pathCopy;
        }

        public static List<string> GetSavedDeviceBookmarkPaths()
        {
            List<string> pathCopy = new List<string>(_singleton._savedDeviceBookmarks);
            return pathCopy;
        }

        //
        // Set of functions for managing defaults
        //
        public static void RestoreDefaultBookmarks()
        {
            System.Collections.Specialized.StringCollection sc = new System.Collections.Specialized.StringCollection();
            // These two device-relative paths become the whole DeviceBookmarks setting; any saved
            // device bookmarks are dropped.
            sc.Add(@"/Media/DCIM/100APPLE");
            sc.Add(@"/Root/Library/Ringtones");
            
            // The old collection is cleared in place before it is replaced.
            iExplorer.Properties.Settings.Default.DeviceBookmarks.Clear();
            iExplorer.Properties.Settings.Default.DeviceBookmarks = sc;
            iExplorer.Properties.Settings.Default.Save();

            RefreshAllBookmarkRootFSIs();
        }

        //
        // Private singleton constructor
        //
        private IEBookmarks()
        {
            _savedLocalBookmarks = new List<string>();
            _savedDeviceBookmarks = new List<string>();

            // LocalBookmarks
            System.Collections.Specialized.StringCollection sc = iExplorer.Properties.Settings.Default[STR_LOCAL_BOOKMARKS] as System.Collections.Specialized.StringCollection;
            if (sc != null)
            {
                foreach (string path in sc)
                {
                    _savedLocalBookmarks.Add(path);
                }
            }

            // DeviceBookmarks
            sc = iExplorer.Properties.Settings.Default[STR_DEVICE_BOOKMARKS] as System.Collections.Specialized.StringCollection;
            if (sc != null)
            {
                foreach (string path in sc)
                {
                    _savedDeviceBookmarks.Add(path);
                }
            }
        }
    } // end IEBookmarks
} // end namespace iExplorer
