/*
 * Stores bookmark paths in application settings as two string collections, one for local paths and
 * one for device paths. Each setter converts its list to a StringCollection, saves the settings at
 * once and then raises BookmarksChanged. Every add, remove or restore is therefore a
 * read-modify-write of a whole property. The getters build a fresh list on each call, so changing
 * a returned list has no effect until it is assigned back. Device adds and removes also queue a
 * snack message and raise property changes on the item, so its bookmark button updates.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Timers;
using Humanizer;
using iExplorer.Properties;
using Application = System.Windows.Application;

namespace iExplorer
{
   internal class IEBookmarks
    {
        public static event EventHandler BookmarksChanged;

        public static void OnBookmarksChanged()
        {
            // The event is raised with a null sender and null arguments, so handlers can rely on
            // neither.
            BookmarksChanged?.Invoke(null, null);
        }

        public static List<string> SavedLocalBookmarks
        {
            // A missing setting reads as an empty list rather than null.
            get => (Settings.Default.LocalBookmarks ?? new StringCollection()).Cast<string>().ToList();
            set
            {
                StringCollection scBookmarks = new StringCollection();
                // A null value throws here, before anything is saved or announced.
                scBookmarks.AddRange(value.ToArray());

                Settings.Default.LocalBookmarks = scBookmarks;
                // The settings are saved before the event fires, so handlers that read the
                // property see the stored list.
                Settings.Default.Save();
                OnBookmarksChanged();
            }
        }

        public static List<string> SavedDeviceBookmarks
        {
            get => (Settings.Default.DeviceBookmarks ?? new StringCollection()).Cast<string>().ToList();
            set
            {
                StringCollection scBookmarks = new StringCollection();
                scBookmarks.AddRange(value.ToArray());

                Settings.Default.DeviceBookmarks = scBookmarks;
                Settings.Default.Save();
                OnBookmarksChanged();
            }
        }

        public static void AddLocalBookmark(string path)
        {
            List<string> current = SavedLocalBookmarks;
            // Duplicates are skipped using ordinal, case-sensitive string equality, so "/a" and
            // "/A" are kept as two bookmarks.
            if (!current.Contains(path))
            {
                current.Add(path);
            }
            // The list is written back even when nothing changed, so a duplicate add still saves
            // and still raises BookmarksChanged.
            SavedLocalBookmarks = current;

        }

        public static void AddDeviceBookmark(FileSystemItem devicePathFSI)
        {
            List<string> current = SavedDeviceBookmarks;
            // Bookmarks are matched by PathFromDeviceRoot, not by item identity.
            if (!current.Contains(devicePathFSI.PathFromDeviceRoot))
            {
                current.Add(devicePathFSI.PathFromDeviceRoot);
                Snack.QueueMessage("Bookmark Added:  '" + devicePathFSI.PathFromDeviceRoot + "'", false);
            }
            else
            {
                Snack.QueueMessage("Bookmark Already Exists:  '" + devicePathFSI.PathFromDeviceRoot + "'", false);
            }
            // The list is saved in both branches, so the message for an existing bookmark still
            // triggers a save and a change event.
            SavedDeviceBookmarks = current;
            // These notifications make bound UI re-read the toggle state and the button colour
            // after the stored list has changed.
            devicePathFSI?.OnPropertyChanged("ToggleBookmarkWillAdd");
            devicePathFSI?.OnPropertyChanged("PreviewDetail_BtnBookmarkBackgroundColor");
        }

        public static void RemoveDeviceBookmark(FileSystemItem devicePathFSI)
        {
            List<string> current = SavedDeviceBookmarks;

            if (current.Contains(devicePathFSI.PathFromDeviceRoot))
            {
                // List.Remove drops only the first match. Adds skip duplicates, so normally there
                // is only one.
                current.Remove(devicePathFSI.PathFromDeviceRoot);
                Snack.QueueMessage("Bookmark Removed:  '" + devicePathFSI.PathFromDeviceRoot + "'", false);
            }
            else
            {
                Snack.QueueMessage("Bookmark Not Found:  '" + devicePathFSI.PathFromDeviceRoot + "'", false);
            }

            SavedDeviceBookmarks = current;
            devicePathFSI?.OnPropertyChanged("ToggleBookmarkWillAdd");
            devicePathFSI?.OnPropertyChanged("PreviewDetail_BtnBookmarkBackgroundColor");
        }

        public static void RestoreDefaultBookmarks()
        {
            // This replaces every device bookmark with these two paths. Local bookmarks are left
            // untouched, and the setter saves and raises the event.
            SavedDeviceBookmarks = new List<string>
                                   {
                                       "/Media/DCIM/100APPLE",
                                       "/Root/Library/Ringtones"
                                   };
        }
    }
}
