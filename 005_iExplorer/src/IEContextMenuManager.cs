/*
 * Builds one shared WPF context menu whose items take their enabled state and some headers from
 * bindings to this manager's own properties. Views push the current selection and the current
 * directory in through UpdateContextMenuWithFSI. The two property setters then raise
 * PropertyChanged for every derived property, so WPF re-reads the menu state. Click handlers act
 * on currentFSIs. Actions that need one target use the single selected item, or else the current
 * directory. Both values are replaced on every update, the selection first and then the directory.
 */
using iExplorer;
using iExplorer.Actions;
using iExplorer.Tasks;
using iExplorer.Utilities;
using Microsoft.Win32;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

// Manages the IE Context Menu.
namespace iExplorer
{
    /// <summary>
    /// One instance, sharedInstance, owns ctxMenu. Every view that shows SharedFSIContextMenu
    /// therefore sees the same items and the same selection state.
    /// </summary>
    public class IEContextMenuManager : INotifyPropertyChanged
    {

        public static IEContextMenuManager sharedInstance { get; } = new IEContextMenuManager();
        public ContextMenu ctxMenu { get; } = new ContextMenu();

        /// <summary>
        /// The items' context menu, shared by the views (the navbar, the explorer list, the items).
        /// </summary>
        public static ContextMenu SharedFSIContextMenu => sharedInstance.ctxMenu;

        public IEContextMenuManager()
        {
            // The binding paths given below, such as "miEnabledOpen", are resolved against the
            // DataContext. Pointing it at the manager makes them read this class's properties.
            this.ctxMenu.DataContext = this;

            // newMenuItem appends each item as it is created, so these calls and the separators
            // between them set the order the menu shows.
            newMenuItem("Open", "miEnabledOpen").Click += mi_Open_Click;
            this.ctxMenu.Items.Add(new Separator());
            newMenuItem("Delete", "miEnabledDelete").Click += mi_Delete_Click;
            newMenuItem("New Folder", "miEnabledNewFolder").Click += mi_NewFolder_Click;
            this.ctxMenu.Items.Add(new Separator());
            // Refresh gets no enabled binding, so it stays enabled. Its header is bound to
            // miRefreshHeader and reads "Back Up Now" when a single backup root is selected.
            var refreshMI = newMenuItem("Refresh");
            refreshMI.SetBinding(MenuItem.HeaderProperty, new System.Windows.Data.Binding("miRefreshHeader"));
            refreshMI.Click += mi_Refresh_Click;
            this.ctxMenu.Items.Add(new Separator());
            newMenuItem("Add Files...", "miEnabledAddFiles").Click += mi_AddFiles_Click;
            newMenuItem("Export to Folder...", "miEnabledExportToDestination").Click += mi_ExportToDestination_Click;
            newMenuItem("View in Explorer...", "miEnabledViewInExplorer").Click += mi_ViewInExplorer_Click;
            newMenuItem("Scan Contents...", "miEnabledScanContents").Click += mi_ScanContents_Click;
            this.ctxMenu.Items.Add(new Separator());
            newMenuItem("Bookmark This Item", "miEnabledAddBookmark").Click += mi_AddBookmark_Click;
            var mountMI = newMenuItem("Mount as Disk", "miEnabledDiskMounting");
            mountMI.SetBinding(MenuItem.HeaderProperty, new System.Windows.Data.Binding("miMountHeader"));
            // The target is the single selected item or, failing that, the current directory. With
            // neither, the null-conditional call does nothing.
            mountMI.Click += (s, e) => this.selectedFSIOrParentDir?.ToggleMoutedDisk();

        }

        /// <summary>
        /// Appends the item to ctxMenu before returning it, so callers only attach handlers or
        /// extra bindings. An item created without a path has no IsEnabled binding.
        /// </summary>
        private MenuItem newMenuItem(string headerText, string enabledBindingPath = null)
        {
            var mi = new MenuItem();
            mi.Header = headerText;
            this.ctxMenu.Items.Add(mi);

            if (enabledBindingPath != null)
            {
                mi.SetBinding(MenuItem.IsEnabledProperty, new System.Windows.Data.Binding(enabledBindingPath));
            }

            return mi;
        }

        private void mi_RemoveBookmark_Click(object sender, RoutedEventArgs e)
        {

        }

        /// <summary>
        /// A single selected DeviceBackupRoot starts a backup instead of a reload. Otherwise each
        /// selected item reloads its own children and its parent's, so the containing list also
        /// updates. With two files in one folder selected, that folder is reloaded twice. With
        /// nothing selected, only the current directory reloads.
        /// </summary>
        private void mi_Refresh_Click(object sender, RoutedEventArgs e)
        {
            if (currentFSIs.Count == 1 && currentFSIs[0].FSIType == FSItemType.DeviceBackupRoot)
            {
                RefreshBackup();
            }
            else
            {
                if (currentFSIs.Count > 0)
                {
                    foreach (var fsi in currentFSIs)
                    {
                        fsi.RefreshChildren();
                        fsi.ParentNode.RefreshChildren();
                    }
                }
                else
                {
                    currentDirectoryFSI.RefreshChildren();
                }
            }
        }

        /// <summary>
        /// "Back Up Now": the device is backed up again where its backup is (a new one goes to the
        /// folder for new backups, else the backup tool's own), and the backup is listed anew when the run ends.
        /// </summary>
        private void RefreshBackup()
        {
            // Only reached from mi_Refresh_Click after it has checked for exactly one item of type
            // DeviceBackupRoot.
            var fsiBackup = (IEBackupFSI)currentFSIs[0];
            var backup = fsiBackup.Backup;
            // An existing backup is passed the folder that contains its Location, and a new one is
            // passed null. If Backup is null, nothing starts.
            backup?.BackupAndParseAsync(backup.BackupExists ? System.IO.Path.GetDirectoryName(backup.Location) : null, fsiBackup.fsi_BackupExplorer);
        }

        private void mi_ViewInExplorer_Click(object sender, RoutedEventArgs e)
        {
            foreach (var fsi in currentFSIs)
            {
                // Each selected item is opened separately, one call per item.
                fsi.Action_ViewInExplorer();
            }
        }

        private void mi_ScanContents_Click(object sender, RoutedEventArgs e)
        {
            if (currentFSIs.Count > 0)
            {
                // Only the first selected item is scanned, even when several are selected.
                IEScanAllFilesDialog winAllFiles = new IEScanAllFilesDialog(currentFSIs[0]);
                winAllFiles.Show();
            }
            return;
        }


        private void mi_ExportToDestination_Click(object sender, RoutedEventArgs e)
        {
            // Cancelling the dialog exports nothing. On OK, every selected item goes to the same
            // chosen folder.
            var folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();
            folderBrowserDialog.Description = "Select target folder to export file(s) to.";
            if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                foreach (var fsi in currentFSIs)
                {
                    fsi.Action_ExportToDestination(folderBrowserDialog.SelectedPath);
                }
            }


            return;
        }

        private void mi_AddFiles_Click(object sender, RoutedEventArgs e)
        {
            FileSystemItem targetFSI = null;

            // The target follows the same rule as selectedFSIOrParentDir, which enables this item.
            // Exactly one selection wins; zero or several selections fall back to the current
            // directory. With neither available, no dialog opens.
            if (currentFSIs.Count == 1)
            {
                targetFSI = currentFSIs[0];
            }
            else if (currentDirectoryFSI != null)
            {
                targetFSI = currentDirectoryFSI;
            }

            if (targetFSI != null)
            {
                OpenFileDialog openFileDialog = new OpenFileDialog();
                openFileDialog.Title = "Select files to import...";
                openFileDialog.Multiselect = true;
                if (openFileDialog.ShowDialog() == true)
                {
                    if (openFileDialog.FileNames != null && openFileDialog.FileNames.Length > 0)
                    {
                        foreach (string filePath in openFileDialog.FileNames)
                        {
                            // Each chosen file is wrapped as a local item and gets its own copy
                            // action into targetFSI, so one import per file is started.
                            var uac = new UserActionCopy(new IELocalFSI(null, filePath, true, true), null, targetFSI, null, null);
                            uac.Start();
                        }
                    }
                }
            }

            return;
        }

        private void mi_NewFolder_Click(object sender, RoutedEventArgs e)
        {
            // Same target rule as mi_AddFiles_Click and miEnabledNewFolder.
            if (currentFSIs.Count == 1)
            {
                currentFSIs[0].Action_NewFolder();
            }
            else if (currentDirectoryFSI != null)
            {
                currentDirectoryFSI.Action_NewFolder();
            }
            return;
        }

        private void mi_Delete_Click(object sender, RoutedEventArgs e)
        {
            // The whole selection goes into one delete action rather than one action per item.
            IEAction.AddDeleteActionWithSourceArray(currentFSIs);
        }

        private void mi_Duplicate_Click(object sender, RoutedEventArgs e)
        {
            return;
        }

        private void mi_Paste_Click(object sender, RoutedEventArgs e)
        {
            return;
        }

        private void mi_Copy_Click(object sender, RoutedEventArgs e)
        {
            return;
        }

        private void mi_AddBookmark_Click(object sender, RoutedEventArgs e)
        {
            foreach (var selectedFSI in currentFSIs)
            {
                // Only DevicePath and LocalPath items are bookmarked. Selected items of any other
                // type are skipped without notice.
                if (selectedFSI.FSIType == FSItemType.DevicePath)
                {
                    IEBookmarks.AddDeviceBookmark(selectedFSI as IEDevicePathFSI);
                }
                else if (selectedFSI.FSIType == FSItemType.LocalPath)
                {
                    IEBookmarks.AddLocalBookmark(selectedFSI.FullPath);
                }
            }
        }

        private void mi_OpenWith_Click(object sender, RoutedEventArgs e)
        {
            return;
        }

        private void mi_Open_Click(object sender, RoutedEventArgs e)
        {
            if (currentFSIs.Count > 0)
            {
                // Opens only the first selected item, even when several are selected.
                currentFSIs[0].ActivateDirectory(false);
            }
            return;
        }

        #region Notify

        public event PropertyChangedEventHandler PropertyChanged;
        public virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion Notify



        #region Bindings




        private List<FileSystemItem> _currentFSIs;

        /// <summary>
        /// Equals on a List compares references. Assigning a new list always counts as a change,
        /// while the same list changed in place raises nothing. Every property derived from the
        /// selection is announced so that its binding re-reads it.
        /// </summary>
        public List<FileSystemItem> currentFSIs
        {
            get
            {
                return _currentFSIs;
            }
            set
            {
                if (Equals(_currentFSIs, value)) return;
                _currentFSIs = value;

                this.OnPropertyChanged("firstFSI");
                this.OnPropertyChanged("selectedFSIOrParentDir");
                this.OnPropertyChanged("miEnabledNewFolder");
                this.OnPropertyChanged("miEnabledAddFiles");
                this.OnPropertyChanged("miEnabledDiskMounting");
                this.OnPropertyChanged("miMountHeader");
                this.OnPropertyChanged("miRefreshHeader");
                this.OnPropertyChanged("miEnabledOpen");
                this.OnPropertyChanged("miEnabledAddBookmark");
                this.OnPropertyChanged("miEnabledDelete");
                this.OnPropertyChanged("miEnabledExportToDestination");
                this.OnPropertyChanged("miEnabledViewInExplorer");
                this.OnPropertyChanged("miEnabledScanContents");
                this.OnPropertyChanged("currentFSIs");
            }
        }


        /// <summary>
        /// A null selection becomes an empty list, not null, so the "any item" getters return false
        /// and selectedFSIOrParentDir falls back to the directory. A new list is built on each
        /// call, so the setter always raises its notifications.
        /// </summary>
        public static void UpdateContextMenuWithFSI(FileSystemItem selectedFSI, FileSystemItem currentDirectoryFSI)
        {
            List<FileSystemItem> selectedFSIs = new List<FileSystemItem>();

            if (selectedFSI != null)
            {
                selectedFSIs.Add(selectedFSI);
            }

            IEContextMenuManager.sharedInstance.currentFSIs = selectedFSIs;
            IEContextMenuManager.sharedInstance.currentDirectoryFSI = currentDirectoryFSI;
        }

        /// <summary>
        /// The list is stored as given and may be null. The binding getters guard against that with
        /// null-conditional checks.
        /// </summary>
        public static void UpdateContextMenuWithFSI(List<FileSystemItem> selectedFSIs, FileSystemItem currentDirectoryFSI)
        {
            IEContextMenuManager.sharedInstance.currentFSIs = selectedFSIs;
            IEContextMenuManager.sharedInstance.currentDirectoryFSI = currentDirectoryFSI;
        }

        private FileSystemItem _currentDirectoryFSI;

        /// <summary>
        /// Only the properties that read the directory, directly or through selectedFSIOrParentDir,
        /// are announced here.
        /// </summary>
        public FileSystemItem currentDirectoryFSI
        {
            get
            {
                return _currentDirectoryFSI;
            }
            set
            {
                if (Equals(_currentDirectoryFSI, value)) return;
                _currentDirectoryFSI = value;

                this.OnPropertyChanged("selectedFSIOrParentDir");
                this.OnPropertyChanged("miEnabledNewFolder");
                this.OnPropertyChanged("miEnabledAddFiles");
                this.OnPropertyChanged("miEnabledDiskMounting");
                this.OnPropertyChanged("miMountHeader");
                this.OnPropertyChanged("currentDirectoryFSI");
            }
        }


        public FileSystemItem firstFSI
        {
            get
            {
                return this.currentFSIs != null && currentFSIs.Count > 0 ? this.currentFSIs.First() : null;
            }
        }

        /// <summary>
        /// Exactly one selected item is returned itself. Zero, several or a null list give the
        /// current directory; for example, three selected items give the directory.
        /// </summary>
        public FileSystemItem selectedFSIOrParentDir
        {
            get
            {
                return this.currentFSIs!= null && currentFSIs.Count == 1 ? this.firstFSI : this.currentDirectoryFSI;
            }
        }

        public string miRefreshHeader
        {
            get
            {
                return (this.firstFSI?.FSIType == FSItemType.DeviceBackupRoot) ? "Back Up Now" : "Refresh";
            }
        }


        /// <summary>
        /// Enabled when at least one selected item handles Open. A null or empty selection gives
        /// false. The other "Any" getters below follow the same rule.
        /// </summary>
        public bool miEnabledOpen
        {
            get
            {
                return this.currentFSIs?.Any(x => x.HandlesContextMenu_Open) ?? false;
            }
        }

        public bool miEnabledAddBookmark
        {
            get
            {
                return this.currentFSIs?.Any(x => x.HandlesContextMenu_ToggleBookmark) ?? false;
            }
        }

        public bool miEnabledNewFolder
        {
            get
            {
                return this.selectedFSIOrParentDir?.HandlesContextMenu_NewFolder ?? false;
            }
        }

        public bool miEnabledDelete
        {
            get
            {
                return this.currentFSIs?.Any(x => x.HandlesContextMenu_Delete) ?? false;
            }
        }

        public bool miEnabledAddFiles
        {
            get
            {
                return this.selectedFSIOrParentDir?.HandlesContextMenu_AddFiles ?? false;
            }
        }

        public bool miEnabledExportToDestination
        {
            get
            {
                return this.currentFSIs?.Any(x => x.HandlesContextMenu_ExportToDestination) ?? false;
            }
        }

        public bool miEnabledViewInExplorer
        {
            get
            {
                return this.currentFSIs?.Any(x => x.HandlesContextMenu_ViewInExplorer) ?? false;
            }
        }

        /// <summary>
        /// Enabled only when some selected item is a directory of type AppAccess or DevicePath.
        /// </summary>
        public bool miEnabledScanContents
        {
            get
            {
                return this.currentFSIs?.Any(x => (x.IsDirectory && (x.FSIType == FSItemType.AppAccess || x.FSIType == FSItemType.DevicePath))) ?? false;
            }
        }





        // Returns true if the top selected FSI is mountable and not busy mounting or unmounting.
        public bool miEnabledDiskMounting
        {
            get
            {
                var mountFSI = this.selectedFSIOrParentDir;

                // False when there is no target. A null Mount counts as no mount in progress, so a
                // mountable item with no Mount is enabled.
                return (mountFSI?.IsMountable ?? false) && !(mountFSI?.Mount?.MountingOrUnmountingInProgress == true);
            }
        }

        public string miMountHeader
        {
            get
            {
                // The header text comes from the target item and is null when there is no target.
                return this.selectedFSIOrParentDir?.contextMenuMountingHeader;
            }
        }


        #endregion Bindings
    }
}
