/*
 * Builds one context menu shared by all file system items and fills it for the current selection
 * each time it is about to be used. Callers first pass the selection and current folder to
 * UpdateContextMenuWithFSI, which stores them on a single lazily created instance. That instance
 * rebuilds the menu's items and sets which are enabled. The click handlers wired in the
 * constructor then act on the stored selection and folder, so they rely on that update having run.
 * An item with its own context menu lends its entries to the shared menu, and they are handed back
 * at the next update.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using iExplorer.Actions;
using System.Windows;
using Microsoft.Win32;
using iExplorer.Utilities;

namespace iExplorer
{
    internal class IEContextMenuManager
    {
        /// <summary>
        /// Static and created on the first read of SharedFSIContextMenu; every item and handler
        /// below fills this one menu.
        /// </summary>
        private static ContextMenu _sharedFSIContextMenu;
        /// <summary>
        /// Selection from the last update; the update replaces null with an empty list, so after it
        /// this is never null, though it may be empty.
        /// </summary>
        private List<IEFileSystemItem> _currentFSIs;
        /// <summary>
        /// Folder being viewed at the last update, used as the target when no single item is
        /// selected; it may be null.
        /// </summary>
        private IEFileSystemItem _currentDirectoryFSI;
        /// <summary>
        /// The item's own menu whose entries are currently shown in the shared menu, or null.
        /// </summary>
        private ContextMenu _itemsOwnerMenu;

        /// <summary>
        /// Moves borrowed entries back to their owning menu in their original order. The items are
        /// copied to a list before the shared menu is cleared, and cleared before being added to
        /// the owner, because a WPF element can be in only one menu's Items at a time. Resetting
        /// the owner to null makes a second call do nothing.
        /// </summary>
        private void ReturnBorrowedMenuItems()
        {
            if (_itemsOwnerMenu == null) return;
            List<object> items = _sharedFSIContextMenu.Items.Cast<object>().ToList();
            _sharedFSIContextMenu.Items.Clear();
            foreach (object item in items) _itemsOwnerMenu.Items.Add(item);
            _itemsOwnerMenu = null;
        }

        // Standard menu items
        private readonly MenuItem mi_Open = new MenuItem() { Header = "Open" };
        /// <summary>
        /// Like the other named items, this is made once per instance and reused by every rebuild,
        /// so an IsEnabled value set in one update stays until a later update sets it again.
        /// </summary>
        private readonly MenuItem mi_Refresh = new MenuItem() { Header = "Refresh" };
        private readonly MenuItem mi_AddBookmark = new MenuItem() { Header = "Bookmark This Item" };
        private readonly MenuItem mi_Delete = new MenuItem() { Header = "Delete" };
        private readonly MenuItem mi_NewFolder = new MenuItem() { Header = "New Folder" };
        private readonly MenuItem mi_AddFiles = new MenuItem() { Header = "Add Files..." };
        private readonly MenuItem mi_ExportToDestination = new MenuItem() { Header = "Export to Folder..." };
        private readonly MenuItem mi_ViewInExplorer = new MenuItem() { Header = "View in Explorer..." };
        private readonly MenuItem mi_ScanContents = new MenuItem() { Header = "Scan Contents..." };

        // Disk mounting menu items
        private readonly MenuItem mi_MountAsDisk = new MenuItem() { Header = "Mount as Disk" };
        private readonly MenuItem mi_Unmount = new MenuItem() { Header = "Unmount" };

        /// <summary>
        /// Disabled placeholders with no Click handler, shown instead of Mount as Disk or Unmount
        /// while an operation on the item is still pending.
        /// </summary>
        private readonly MenuItem mi_Mounting = new MenuItem() { Header = "Mounting...", IsEnabled = false };
        private readonly MenuItem mi_Unmounting = new MenuItem() { Header = "Unmounting...", IsEnabled = false };

        /// <summary>
        /// A single separator instance, so SetupMountingMenuItems can find and remove it by
        /// reference on the next rebuild.
        /// </summary>
        private readonly Separator mi_MountSeparator = new Separator();

        /// <summary>
        /// The only instance, created together with the menu in SharedFSIContextMenu; the static
        /// Update methods forward to it.
        /// </summary>
        static IEContextMenuManager _sharedInstance = null;

        /// <summary>
        /// Appends the fixed entries in display order to a menu that has already been cleared. The
        /// named items are shared, so adding them to a menu that still holds them would fail. Each
        /// separator is new, because one separator cannot sit at two positions. Mount entries are
        /// added afterwards by SetupMountingMenuItems.
        /// </summary>
        private void AddStandardMenuItems()
        {
            _sharedFSIContextMenu.Items.Add(mi_Open);
            _sharedFSIContextMenu.Items.Add(new Separator());

            _sharedFSIContextMenu.Items.Add(mi_Delete);
            _sharedFSIContextMenu.Items.Add(mi_NewFolder);
            _sharedFSIContextMenu.Items.Add(new Separator());

            _sharedFSIContextMenu.Items.Add(mi_Refresh);
            _sharedFSIContextMenu.Items.Add(new Separator());            

            _sharedFSIContextMenu.Items.Add(mi_AddFiles);
            _sharedFSIContextMenu.Items.Add(mi_ExportToDestination);
            _sharedFSIContextMenu.Items.Add(mi_ViewInExplorer);
            _sharedFSIContextMenu.Items.Add(mi_ScanContents);
            _sharedFSIContextMenu.Items.Add(new Separator());

            _sharedFSIContextMenu.Items.Add(mi_AddBookmark);
        }

        /// <summary>
        /// Private, so the only instance comes from SharedFSIContextMenu; handlers are attached
        /// here once, and because the items are reused they are never attached twice.
        /// </summary>
        private IEContextMenuManager()
        {
            mi_Open.Click += new System.Windows.RoutedEventHandler(mi_Open_Click);
            mi_Delete.Click += new System.Windows.RoutedEventHandler(mi_Delete_Click);
            mi_NewFolder.Click += new System.Windows.RoutedEventHandler(mi_NewFolder_Click);
            mi_Refresh.Click += new System.Windows.RoutedEventHandler(mi_Refresh_Click);
            mi_AddFiles.Click += new System.Windows.RoutedEventHandler(mi_AddFiles_Click);
            mi_ExportToDestination.Click += new System.Windows.RoutedEventHandler(mi_ExportToDestination_Click);
            mi_ViewInExplorer.Click += new System.Windows.RoutedEventHandler(mi_ViewInExplorer_Click);
            mi_ScanContents.Click += new System.Windows.RoutedEventHandler(mi_ScanContents_Click);
            mi_AddBookmark.Click += new System.Windows.RoutedEventHandler(mi_AddBookmark_Click);

            mi_MountAsDisk.Click += new System.Windows.RoutedEventHandler(mi_MountAsDisk_Click);
            mi_Unmount.Click += new System.Windows.RoutedEventHandler(mi_Unmount_Click);
        }

        private void mi_RemoveBookmark_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            foreach (IEFileSystemItem fsi in _currentFSIs)
            {
                if (IEFSIBookmarksRoot.FSIIsBookmark(fsi))
                {
                    IEBookmarks.RemoveDeviceBookmark(fsi as IEDevicePathFSI);
                }
            }
        }

        /// <summary>
        /// Three cases: a lone backup root starts a new backup; one or more other items each reload
        /// their children, their parent's children and their display; with nothing selected, the
        /// current folder reloads. For example, two selected folders cause four child reloads, one
        /// per folder and one per parent.
        /// </summary>
        private void mi_Refresh_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (_currentFSIs.Count == 1 && _currentFSIs[0].FSIType == FSItemType.DeviceBackupRoot)
            {
                // Perform an actual backup on this device
                IEBackupFSI backupFSI = (_currentFSIs[0] as IEBackupFSI);

                if (IETabItemControl.GlobalActiveTabItemControl != null)
                    IETabItemControl.GlobalActiveTabItemControl.ShowLoadingUIElement(true, "Performing backup, please wait...");

                // The call is asynchronous, so this handler returns before the backup ends; the
                // loading element is shown first so that it is up while the backup runs.
                backupFSI.Backup.BackupAndParseAsync(MPDeviceBackup.DefaultBasePath, backupFSI.fsi_BackupExplorer);                
            }
            else if (_currentFSIs.Count > 0)
            {
                foreach (IEFileSystemItem fsi in _currentFSIs)
                {
                    fsi.RefreshChildren();                    
                    fsi.ParentNode.RefreshChildren();
                    fsi.RefreshUI();
                }
            }
            else
            {
                _currentDirectoryFSI.RefreshChildren();
                _currentDirectoryFSI.RefreshUI();
            }
        }

        /// <summary>
        /// Target rule shared with SetupMountingMenuItems: exactly one selected item is used,
        /// otherwise the current folder only when it is mountable; with no target nothing happens.
        /// The item acted on is therefore the one whose state chose the menu entry.
        /// </summary>
        private void mi_MountAsDisk_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            IEFileSystemItem fsi = null;

            if (_currentFSIs.Count == 1)
            {
                fsi = _currentFSIs[0];
            }
            else if (_currentDirectoryFSI != null && _currentDirectoryFSI.IsMountable)
            {
                fsi = _currentDirectoryFSI;
            }

            if (fsi != null)
            {
                fsi.Action_MountAsDisk();
            }
        }

        /// <summary>
        /// Uses the same target rule as the mount handler above.
        /// </summary>
        private void mi_Unmount_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            IEFileSystemItem fsi = null;

            if (_currentFSIs.Count == 1)
            {
                fsi = _currentFSIs[0];
            }
            else if (_currentDirectoryFSI != null && _currentDirectoryFSI.IsMountable)
            {
                fsi = _currentDirectoryFSI;
            }

            if (fsi != null)
            {
                fsi.Action_UnmountAsDisk();                
            }
        }

        private void mi_AlwaysMount_Click(object sender, System.Windows.RoutedEventArgs e)
        {            
            IEFileSystemItem fsi = null;

            if (_currentFSIs.Count == 1)
            {
                fsi = _currentFSIs[0];
            }
            else if (_currentDirectoryFSI != null && _currentDirectoryFSI.IsMountable)
            {
                fsi = _currentDirectoryFSI;
            }

            if (fsi != null)
            {
                IEAutoMountItem autoMountItem = IEAutoMountItem.FindItemWithFSI(fsi);

                if (autoMountItem == null)
                {
                    IEAutoMountItem.AddItem(fsi);
                }
                else
                {                    
                    IEAutoMountItem.RemoveItem(autoMountItem);
                }
            }
        }

        private void mi_MountingPrefs_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            IEPreferences.ShowDiskMountPreferences();
        }

        /// <summary>
        /// Acts on every selected item, one call each; an empty selection does nothing.
        /// </summary>
        private void mi_ViewInExplorer_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            foreach (IEFileSystemItem fsi in _currentFSIs)
            {
                fsi.Action_ViewInExplorer();
            }            
        }

        /// <summary>
        /// Scans only the first selected item; the menu enables this entry only for a single
        /// selected directory that is a device path or app-access item.
        /// </summary>
        private void mi_ScanContents_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            IEScanAllFilesDialog dialog = new IEScanAllFilesDialog(_currentFSIs[0]);
            dialog.Show();
        }

        /// <summary>
        /// Every selected item goes to the one folder chosen; cancelling the folder dialog exports
        /// nothing.
        /// </summary>
        private void mi_ExportToDestination_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            System.Windows.Forms.FolderBrowserDialog fd = new System.Windows.Forms.FolderBrowserDialog();
            fd.Description = "Select target folder to export file(s) to.";
            System.Windows.Forms.DialogResult result = fd.ShowDialog();

            if (result == System.Windows.Forms.DialogResult.OK)
            {
                foreach (IEFileSystemItem fsi in _currentFSIs)
                {
                    fsi.Action_ExportToDestination(fd.SelectedPath);
                }
            }
        }

        /// <summary>
        /// Picks the target like the mount handlers but without the mountable check: one selected
        /// item, else the current folder. Each file chosen in the dialog is wrapped as a local item
        /// and queued as a separate copy action into that target. A cancelled dialog queues
        /// nothing.
        /// </summary>
        private void mi_AddFiles_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            IEFileSystemItem fsi = null;

            if (_currentFSIs.Count == 1)
            {
                fsi = _currentFSIs[0];
            }
            else if (_currentDirectoryFSI != null)
            {
                fsi = _currentDirectoryFSI;
            }

            if (fsi != null)
            {
                OpenFileDialog fd = new OpenFileDialog();
                fd.Title = "Select files to import...";
                fd.Multiselect = true;
                Nullable<bool> result = fd.ShowDialog();

                if (result.HasValue)
                {
                    if (result == true && result.HasValue)
                    {
                        String[] paths = fd.FileNames;
                        if (paths != null && paths.Length > 0)
                        {
                            foreach (String path in paths)
                            {
                                IELocalFSI lfi = new IELocalFSI(null, path, true, true);
                                IEAction.AddCopyActionWithSourceFSI(lfi, fsi);                                
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Creates the folder in the single selected item, else in the current folder; with several
        /// items selected and no current folder, nothing happens.
        /// </summary>
        private void mi_NewFolder_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (_currentFSIs.Count == 1)
            {
                _currentFSIs[0].Action_NewFolder();
            }
            else if (_currentDirectoryFSI != null)
            {
                _currentDirectoryFSI.Action_NewFolder();                
            }
        }

        /// <summary>
        /// The whole selection goes to a single delete action.
        /// </summary>
        private void mi_Delete_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            IEAction.AddDeleteActionWithSourceArray(_currentFSIs);            
        }

        private void mi_Duplicate_Click(object sender, System.Windows.RoutedEventArgs e)
        {

        }

        private void mi_Paste_Click(object sender, System.Windows.RoutedEventArgs e)
        {

        }

        private void mi_Copy_Click(object sender, System.Windows.RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Device paths and local paths are bookmarked in different ways; items of any other type
        /// are passed over.
        /// </summary>
        private void mi_AddBookmark_Click(object sender, System.Windows.RoutedEventArgs e)
        {            
            foreach (IEFileSystemItem fsi in _currentFSIs)
            {
                if (fsi.FSIType == FSItemType.DevicePath)
                    IEBookmarks.AddDeviceBookmark(fsi as IEDevicePathFSI);
                else if (fsi.FSIType == FSItemType.LocalPath)
                    IEBookmarks.AddLocalBookmark(fsi.FullPath);
            }
        }

        private void mi_OpenWith_Click(object sender, System.Windows.RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Only the first selected item is opened, even when several are selected.
        /// </summary>
        private void mi_Open_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (_currentFSIs.Count > 0)
            {
                _currentFSIs[0].Action_Open();
            }
        }

        /// <summary>
        /// Lazily creates both the menu and the manager instance, each checked on its own; reading
        /// this property is what makes _sharedInstance usable, hence the reads at the top of the
        /// Update methods.
        /// </summary>
        public static ContextMenu SharedFSIContextMenu
        {
            get
            {
                if (_sharedFSIContextMenu == null)
                {
                    _sharedFSIContextMenu = new ContextMenu();
                }

                if (_sharedInstance == null)
                {
                    _sharedInstance = new IEContextMenuManager();
                }

                return _sharedFSIContextMenu;
            }
        }

        /// <summary>
        /// A null selection becomes an empty list, which later yields the menu for the current
        /// folder alone.
        /// </summary>
        public static void UpdateContextMenuWithFSI(IEFileSystemItem selectedFSI, IEFileSystemItem currentDirectoryFSI)
        {            
            // Force the setup of the shared context menu
            System.Windows.Controls.ContextMenu ctxMenu = SharedFSIContextMenu;

            List<IEFileSystemItem> fsiList = new List<IEFileSystemItem>();
            if (selectedFSI != null) fsiList.Add(selectedFSI);            
            _sharedInstance.UpdateContextMenuInstanceWithFSI(fsiList, currentDirectoryFSI);
        }

        /// <summary>
        /// A null list is allowed; the instance method turns it into an empty one.
        /// </summary>
        public static void UpdateContextMenuWithFSI(List<IEFileSystemItem> selectedFSIs, IEFileSystemItem currentDirectoryFSI)
        {
            // Force the setup of the shared context menu
            System.Windows.Controls.ContextMenu ctxMenu = SharedFSIContextMenu;

            _sharedInstance.UpdateContextMenuInstanceWithFSI(selectedFSIs, currentDirectoryFSI);
        }

        /// <summary>
        /// Rebuilds only the mount section at the end of the menu. It first removes any mount
        /// entries already present, so repeated calls never duplicate them. It then picks the
        /// target with the rule used by the mount handlers and adds a separator plus one entry, but
        /// only if that target is mountable.
        /// </summary>
        private void SetupMountingMenuItems()
        {
            // clear out any existing mount-related menu items before we start
            if (_sharedFSIContextMenu.Items.Contains(mi_MountAsDisk)) _sharedFSIContextMenu.Items.Remove(mi_MountAsDisk);
            if (_sharedFSIContextMenu.Items.Contains(mi_Unmount)) _sharedFSIContextMenu.Items.Remove(mi_Unmount);
            if (_sharedFSIContextMenu.Items.Contains(mi_Mounting)) _sharedFSIContextMenu.Items.Remove(mi_Mounting);
            if (_sharedFSIContextMenu.Items.Contains(mi_Unmounting)) _sharedFSIContextMenu.Items.Remove(mi_Unmounting);
            if (_sharedFSIContextMenu.Items.Contains(mi_MountSeparator)) _sharedFSIContextMenu.Items.Remove(mi_MountSeparator);

            // now figure out which menu items to add
            IEFileSystemItem fsi = null;

            if (_currentFSIs.Count == 1)
            {
                fsi = _currentFSIs[0];
            }
            else if (_currentDirectoryFSI != null && _currentDirectoryFSI.IsMountable)
            {
                fsi = _currentDirectoryFSI;
            }

            if (fsi != null && fsi.IsMountable)
            {                
                _sharedFSIContextMenu.Items.Add(mi_MountSeparator);

                // Four outcomes: pending and mounted shows Unmounting, pending and not mounted
                // shows Mounting, idle and mounted shows Unmount, idle and not mounted shows Mount
                // as Disk. For example, two selected items with a mountable, mounted, idle current
                // folder give the separator and Unmount.
                Boolean isMounted = IEMountDevice.IsFSIMounted(fsi);
                Boolean isWaitingOnMount = IEMountDevice.IsFSIWaitingOnMount(fsi);

                if (isWaitingOnMount)
                {
                    if (isMounted)
                    {
                        // still mounted while an operation is pending, so it is unmounting
                        _sharedFSIContextMenu.Items.Add(mi_Unmounting);
                    }
                    else
                    {
                        // we're waiting on a mount, but we're not mounted yet
                        _sharedFSIContextMenu.Items.Add(mi_Mounting);
                    }
                } 
                else
                {
                    if (isMounted)
                    {
                        _sharedFSIContextMenu.Items.Add(mi_Unmount);
                    }
                    else
                    {
                        _sharedFSIContextMenu.Items.Add(mi_MountAsDisk);
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds the shared menu for a new selection. Borrowed entries must go back before the
        /// clear, or clearing would drop them from every menu. One selected item with a menu of its
        /// own lends that menu's entries. One item using the shared menu gets the standard entries,
        /// enabled from its own flags. Zero or several items get the standard entries, each enabled
        /// when any item allows it.
        /// </summary>
        private void UpdateContextMenuInstanceWithFSI(List<IEFileSystemItem> selectedFSIs, IEFileSystemItem currentDirectoryFSI)
        {
            if (selectedFSIs == null) selectedFSIs = new List<IEFileSystemItem>();

            _currentFSIs = selectedFSIs;
            _currentDirectoryFSI = currentDirectoryFSI;
            ReturnBorrowedMenuItems();
            _sharedFSIContextMenu.Items.Clear();

            if (selectedFSIs.Count == 1)
            {
                IEFileSystemItem fsi = selectedFSIs[0];

                // If we're dealing with a FSI that has its own context menu, show its items
                if (fsi.ContextMenu != _sharedFSIContextMenu)
                {
                    if (fsi.ContextMenu != null)
                    {
                        // Copied to a list and removed from the owner first, since each entry can
                        // belong to only one menu at a time.
                        List<object> ownItems = fsi.ContextMenu.Items.Cast<object>().ToList();
                        fsi.ContextMenu.Items.Clear();
                        // Remembered so ReturnBorrowedMenuItems can move the entries back at the
                        // next update.
                        _itemsOwnerMenu = fsi.ContextMenu;
                        foreach (object mi in ownItems)
                            {                                
                                _sharedFSIContextMenu.Items.Add(mi);
                            }
                    }
                }
                // Otherwise, interpret this FSI to find out which context menu items to enable
                else
                {
                    AddStandardMenuItems();

                    mi_Open.IsEnabled = fsi.HandlesContextMenu_Open;
                    mi_AddBookmark.IsEnabled = fsi.HandlesContextMenu_AddBookmark;
                    mi_Delete.IsEnabled = fsi.HandlesContextMenu_Delete;
                    mi_NewFolder.IsEnabled = fsi.HandlesContextMenu_NewFolder;
                    mi_AddFiles.IsEnabled = fsi.HandlesContextMenu_AddFiles;
                    mi_ExportToDestination.IsEnabled = fsi.HandlesContextMenu_ExportToDestination;
                    mi_ViewInExplorer.IsEnabled = fsi.HandlesContextMenu_ViewInExplorer;                    
                    // Scan Contents starts off and is turned on only for a directory that is a
                    // device path or app-access item.
                    mi_ScanContents.IsEnabled = false;

                    if (fsi.IsDirectory)
                    {
                        if (fsi is IEDevicePathFSI || fsi is IEDeviceAppAccessFSI)
                        {
                            mi_ScanContents.IsEnabled = true;
                        }
                    }

                    SetupMountingMenuItems();
                }
            }
            else
            {
                // An empty selection also lands here: every per-item flag stays false, and only
                // Refresh and the folder-based entries can be enabled.
                AddStandardMenuItems();

                bool openEnabled = false;
                bool addBookmarkEnabled = false;
                bool deleteEnabled = false;
                bool exportEnabled = false;
                bool viewEnabled = false;

                // Each flag is an any-of: with one item that handles Delete and one that does not,
                // Delete is enabled and its handler passes both items on.
                foreach (IEFileSystemItem fsi in selectedFSIs)
                {
                    if (fsi.HandlesContextMenu_Open)
                        openEnabled = true;

                    if (fsi.HandlesContextMenu_AddBookmark)
                        addBookmarkEnabled = true;

                    if (fsi.HandlesContextMenu_Delete)
                        deleteEnabled = true;

                    if (fsi.HandlesContextMenu_ExportToDestination)
                        exportEnabled = true;

                    if (fsi.HandlesContextMenu_ViewInExplorer)
                        viewEnabled = true;
                }
                
                mi_Open.IsEnabled = openEnabled;
                mi_AddBookmark.IsEnabled = addBookmarkEnabled;
                mi_Delete.IsEnabled = deleteEnabled;
                mi_NewFolder.IsEnabled = false;
                mi_AddFiles.IsEnabled = false;
                mi_ExportToDestination.IsEnabled = exportEnabled;
                mi_ViewInExplorer.IsEnabled = viewEnabled;
                mi_ScanContents.IsEnabled = false;
                mi_Refresh.IsEnabled = true;

                // If we're multi-selecting, the user might be viewing this context menu on empty space in the tree.
                // Because of this, we still want to make New Folder / Add Files available
                if (currentDirectoryFSI != null)
                {
                    // New Folder and Add Files target the current folder, the same field just
                    // stored from currentDirectoryFSI, so they follow its read-only state.
                    mi_NewFolder.IsEnabled = !_currentDirectoryFSI.IsReadOnly();
                    mi_AddFiles.IsEnabled = !_currentDirectoryFSI.IsReadOnly();
                }

                SetupMountingMenuItems();
            }

            // Only show this context menu if it has items in it
            if (SharedFSIContextMenu.Items.Count > 0)
                SharedFSIContextMenu.Visibility = Visibility.Visible;
            else
                SharedFSIContextMenu.Visibility = Visibility.Hidden;
        }
    }    
}
