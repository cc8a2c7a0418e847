/*
 * Shows the children of the active folder item in a data grid and turns the grid's selection into
 * the state read by its status text, export buttons and context-menu properties. Activation events
 * from the base class replace CurrentParentFSI, reload the ItemFilter's items and clear the
 * selection. dataGrid_SelectionChanged copies the grid's selection into SelectedItems, and the
 * SelectedItems and SelectedItem setters re-announce every property derived from them. The preview
 * mouse handlers share mouseIsFileDragging and the WillEditOnMouseUp counter to separate
 * selecting, dragging through IEDragHelper and starting a rename. Exports ask for a folder with a
 * dialog and start a UserActionCopy, and a failed child load is exposed through the Center*
 * properties.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using iExplorer.Actions;
using iExplorer.Tasks;
using iExplorer.Lib;
using iExplorer.Utilities;
using EnsureThat;
using Humanizer;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for ExplorerDataGrid.xaml
    /// </summary>
    public partial class ExplorerDataGrid : IECenterViewAreaUserControl
    {
        /// <summary>
        /// Starts at FileSystemItem.Root, so the constructor has a parent whose children it can
        /// hand to the filter before any activation event arrives.
        /// </summary>
        private FileSystemItem _currentParentFSI = FileSystemItem.Root;
        public override FileSystemItem CurrentParentFSI
        {
            get { return _currentParentFSI; }
            // Notifies only on a real change, judged by FileSystemItem equality.
            set { if (Equals(_currentParentFSI, value)) { return; } _currentParentFSI = value; OnPropertyChanged(); }
        }

        public override string SearchBoxPlaceholderText => "Search iExplorer";
        public override bool SearchEnabled => true;

        // Selected itme aggregation
        public FileSystemItem SelectedItem { get { return _SelectedItem; } set { if (Equals(_SelectedItem, value)) { return; } _SelectedItem = value;

                // Each property below reads SelectedItem. A new property that depends on
                // SelectedItem has to be added to this list, or its value is not re-announced when
                // the selection changes.
                OnPropertyChanged(nameof(CtxEnabled_Open));

                OnPropertyChanged(nameof(Ctx_Delete_Str));

                OnPropertyChanged(nameof(AddFilesTarget));
                OnPropertyChanged(nameof(CtxEnabled_AddFiles));

                OnPropertyChanged(nameof(Ctx_ExportToDestination_Str));

                OnPropertyChanged(nameof(SelectedItemOrParent));
                OnPropertyChanged(nameof(CtxEnabled_Bookmark));

                OnPropertyChanged(nameof(Ctx_Mount_WillMount));
                OnPropertyChanged(nameof(Ctx_Mount_Str));
                OnPropertyChanged(nameof(Ctx_ToggleBookmark_String));
                OnPropertyChanged(nameof(CtxEnabled_Rename));

                // Updates the preview before the property's own notification, so the preview shows
                // the new item when listeners react to SelectedItem.
                OnSelectedItemChanged();
                OnPropertyChanged();
            } }
        private FileSystemItem _SelectedItem;

        /// <summary>
        /// List&lt;T&gt; does not override Equals, so this compares references.
        /// dataGrid_SelectionChanged always builds a new list, so every selection change notifies
        /// even when the contents are the same.
        /// </summary>
        public List<FileSystemItem> SelectedItems { get { return _SelectedItems; } set { if (Equals(_SelectedItems, value)) { return; } _SelectedItems = value;
                // These properties read SelectedItems, and the ones below also read SelectedItem.
                // Keep this list in step with any new dependent property.
                OnPropertyChanged(nameof(atLeastOneItemIsSelected));
                OnPropertyChanged(nameof(StatusText));
                OnPropertyChanged(nameof(ExportSelectedItemsEnabled));
                OnPropertyChanged(nameof(ExportSelectedItemsText));

                // Context Menu things
                OnPropertyChanged(nameof(CtxEnabled_Open));
                OnPropertyChanged(nameof(CtxEnabled_Delete));
                OnPropertyChanged(nameof(Ctx_Delete_Str));
                OnPropertyChanged(nameof(CtxEnabled_NewFolder));

                OnPropertyChanged(nameof(AddFilesTarget));
                OnPropertyChanged(nameof(CtxEnabled_AddFiles));

                OnPropertyChanged(nameof(CtxEnabled_ExportToDestination)); OnPropertyChanged(nameof(Ctx_ExportToDestination_Str));
                OnPropertyChanged(nameof(RevealTarget)); OnPropertyChanged(nameof(CtxEnabled_Reveal));

                OnPropertyChanged(nameof(SelectedItemOrParent));
                OnPropertyChanged(nameof(CtxEnabled_Bookmark));

                OnPropertyChanged(nameof(Ctx_Mount_WillMount));
                OnPropertyChanged(nameof(Ctx_Mount_Str));
                
                OnPropertyChanged(nameof(Ctx_ToggleBookmark_String));
                OnPropertyChanged(nameof(CtxEnabled_Rename));
                OnPropertyChanged();
            } }
        /// <summary>
        /// Null until the first selection change, and null again after each folder change. Every
        /// reader uses ?. or a Count check because of that.
        /// </summary>
        private List<FileSystemItem> _SelectedItems;

        // atleast one item is selected
        public bool atLeastOneItemIsSelected => SelectedItems?.Count > 0;

        public string StatusText
        {
            get
            {
                // With two or more items selected, the status counts the selection. With zero or
                // one, it counts all children of the folder. Example: one item selected in a
                // folder of 5 gives "5 Items".
                var multipleSelected = SelectedItems?.Count > 1;
                var items = 
                    multipleSelected
                    ? SelectedItems
                    : CurrentParentFSI?.Children?.ToList();

                // An empty folder, or a parent with no loaded children, gives null rather than "0
                // Items".
                if (items == null || items.Count == 0) { return null; }

                // Humanizer's ToQuantity pluralises the noun: 3 selected gives "3 Selected Items".
                return (multipleSelected ? "Selected Item" : "Item").ToQuantity(items.Count);
            }
        }

        /// <summary>
        /// The photo export bar flag also switches the labels below between album/image wording and
        /// directory/file wording.
        /// </summary>
        public bool ExportEntirePhotoLibraryBtnVisible => CurrentParentFSI?.ShowsPhotosExportBar ?? false;
        public bool ExportDirectoryEnabled => CurrentParentFSI?.Children?.Count > 0;
        /// <summary>
        /// Example: with the photo bar shown for an album named X, this reads "Export Album
        /// 'X'...".
        /// </summary>
        public string ExportCurrentDirectoryText => "Export " + (this.ExportEntirePhotoLibraryBtnVisible ? "Album" : "Directory") + " '" + CurrentParentFSI?.DisplayName + "'...";

        /// <summary>
        /// Enabled as soon as one selected item is available. ExportItems later drops the items
        /// that are not available.
        /// </summary>
        public bool ExportSelectedItemsEnabled => SelectedItems?.Any(i => i.IsAvailable) ?? false;
        public string ExportSelectedItemsText => "Export " + (CurrentParentFSI?.ShowsPhotosExportBar ?? false ? "Selected Image" : "Selected File").ToQuantityNumericOrNone(SelectedItems?.Count);


        /// <summary>
        /// Prefers the first exception that Exceptions() yields from the task's AggregateException
        /// and falls back to the aggregate itself. Task.Exception is null unless the task faulted,
        /// so a successful or missing load gives null.
        /// </summary>
        public Exception LoadError => CurrentParentFSI?.LoadChildrenTask?.Task.Exception?.Exceptions()?.FirstOrDefault() ?? CurrentParentFSI?.LoadChildrenTask?.Task.Exception;
        /// <summary>
        /// All four conditions must hold. The fourth compares against false, so a null Children
        /// collection hides the message; only a non-null, empty collection shows it.
        /// </summary>
        public bool ChildrenAreEmptyOrFailedToLoadMessageIsVisibile => 
            LoadError != null &&
            CurrentParentFSI?.ChildrenLoadingStatus.In(IEFSIChildrenLoadingStatus.Loaded, IEFSIChildrenLoadingStatus.Error) == true &&
            CurrentParentFSI?.LoadChildrenTaskIsPendingBackupState != true &&
            CurrentParentFSI?.Children?.Any() == false;
        public string CenterTitle => CurrentParentFSI?.LoadErrorDisplayContent?.Title;
        /// <summary>
        /// An IEException supplies its own message. Any other error, or none, falls back to the
        /// item's display content.
        /// </summary>
        public string CenterMessage => ((LoadError as IEException)?.Message) ?? (CurrentParentFSI?.LoadErrorDisplayContent?.FallbackMessage);
        /// <summary>
        /// Raw details are shown only for errors that are not IEException. When there is no error,
        /// this is null.
        /// </summary>
        public string CenterDetails => !(LoadError is IEException) ? LoadError?.Message : null;
        public string CenterButtonText => CurrentParentFSI?.LoadErrorDisplayContent?.ButtonText;

        public ExplorerDataGrid()
        {
            // Define our filter before we initilize components
            this.Filter = new ItemFilter(this.ItemPassesFilter, CurrentParentFSI?.Children?.OrderBy(x => x.DisplayName), this.FilterIsUnfilteredDel);

            // Finish building our control
            InitializeComponent();
            
            // Initial setup
            ParentTabItemControl.PropertyChanged += ParentTabItemControl_PropertyChanged;
            // Cancelling both clipboard commands on the grid means Ctrl+C and Ctrl+V in the grid
            // have no effect.
            DataObject.AddPastingHandler(this.dataGrid, OnCancelCommand);
            DataObject.AddCopyingHandler(this.dataGrid, OnCancelCommand);
        }


        /// <summary>
        /// Shared handler that cancels the paste or copy command it receives.
        /// </summary>
        private void OnCancelCommand(object sender, DataObjectEventArgs e) => e.CancelCommand();

        /// <summary>
        /// Runs when the active item's children change. It swaps in the newly ordered children and
        /// re-announces the load-error properties, which depend on the children and on the load
        /// task.
        /// </summary>
        protected override void FileSystemItem_ActiveFSIChildrenChanged(object sender, EventArgs e)
        {
            // Guards against events that arrive before the filter exists.
            if (Filter == null) { return; }
            Filter.Items = (sender as FileSystemItem)?.ChildrenDefaultOrdered;
            LoadErrorPropertiesChanged();
        }
        protected override void FileSystemItem_ActiveFSIChanged(object sender, EventArgs e)
        {
            // The parent is updated even when the filter is missing, so the derived properties
            // follow the new folder in every case.
            this.CurrentParentFSI = sender as FileSystemItem;
            if (Filter == null) { return; }
            // Clears any search text left from the previous folder before its children replace the
            // filter's items.
            this.FilterText = null;
            Filter.Items = CurrentParentFSI?.ChildrenDefaultOrdered;
            ScrollToTopOfDatagrid();
            // Clearing both selections re-announces every selection-based property. With
            // SelectedItems null, targets such as AddFilesTarget and SelectedItemOrParent fall
            // back to the new parent.
            this.SelectedItem = null;
            this.SelectedItems = null;
        }
        /// <summary>
        /// Raises a change for the six properties derived from LoadError, since they have no
        /// setters of their own.
        /// </summary>
        private void LoadErrorPropertiesChanged() => new List<string>() { nameof(LoadError), nameof(this.ChildrenAreEmptyOrFailedToLoadMessageIsVisibile), nameof(this.CenterTitle), nameof(this.CenterMessage), nameof(this.CenterButtonText), nameof(this.CenterDetails) }.ForEach(x => this.OnPropertyChanged(x));

        private void ScrollToTopOfDatagrid()
        {
            // Skipped when the filter shows nothing, so there is nothing to scroll.
            if (this.Filter.FilteredItems.Count > 0)
            {
                // Queued on the dispatcher, so it runs after the current handler has finished
                // rather than inside it.
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    // Expects the grid's first visual child to be a Decorator that wraps a
                    // ScrollViewer. If it is not a Decorator, the resulting NullReferenceException
                    // is caught and nothing scrolls.
                    try
                    {
                        ((VisualTreeHelper.GetChild(dataGrid, 0) as Decorator).Child as ScrollViewer)?.ScrollToTop();
                    }
                    catch
                    {
                    }
                   
                }));
            }
            
        }

        private void ParentTabItemControl_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only a change of icon display mode resizes the image column. Other property changes
            // are ignored.
            if (e.PropertyName == nameof(ParentTabItemControl.IconDisplayMode))
            {
                this.dataGrid.Dispatcher.BeginInvoke(new Action(() =>
                {
                    // The column is kept 18 units wider than the icon row height. Example: a row
                    // height of 32 gives a column width of 50.
                    dataGridColImage.Width = (double)(ParentTabItemControl.IconDisplayModeRowHeight+18);
                }));               
            }
        }

        private void OnSelectedItemChanged()
        {
            // With no item selected, the preview shows the folder itself.
            if (this.ParentTabItemControl != null) { ParentTabItemControl.PreviewControl.ActiveFSI = this.SelectedItem ?? CurrentParentFSI; }
        }

        public void ActivateFSI(FileSystemItem fsi, object sender)
        {
            // Only directories are activated. Calling this with a file does nothing.
            if (fsi.IsDirectory) { fsi.ActivateDirectory(false); }
        }

        #region Filtering
        /// <summary>
        /// Re-runs the filter over the current items.
        /// </summary>
        private void OnHideSystemAppsChanged() => this.Filter.StartFilter();

        /// <summary>
        /// Any object that is not a FileSystemItem, including null, fails the filter.
        /// </summary>
        public override bool ItemPassesFilter(object item) =>
            (item as FileSystemItem)?.MatchesFilterText(FilterText) == true;
        #endregion Filtering

        #region ListView Items
        private void dataGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Opens whatever SelectedItem holds, then marks the event handled so the grid does not
            // process the double-click further.
            SelectedItem?.ActivateDirectory(false);
            e.Handled = true;
        }
        #endregion ListView Items

        #region User File Dragging
        // Used to help determine drag gesture start
        private Point startPoint { get { return _startPoint; } set { if (Equals(_startPoint, value)) { return; } _startPoint = value; OnPropertyChanged(); } }
        private Point _startPoint;

        // Mouse is down on left button
        private bool mouseIsFileDragging = false;

        // Used so the DataGrid does not go into edit mode when clicking once on a selected item
        // Is incremented on each MouseUp where the selected item == the item the mouse button is raised on!!
        private int WillEditOnMouseUp = 0;

        #region Helpers
        private FileSystemItem GetFSIAtPoint(DataGrid dg, Point p)
        {
            // Returns null for a miss, a hit with no visual, or a hit outside any row container.
            FileSystemItem rtn = null;

            HitTestResult hit = VisualTreeHelper.HitTest(dg, p);
            if (hit == null) { return rtn; }

            var hitRaw = hit.VisualHit;
            if (hitRaw == null) { return rtn; }

            // Walks up the visual tree to the row. The exact type check means a subclass of
            // MultiSelectListViewItem would not match.
            while (hitRaw != null && hitRaw.GetType() != typeof(MultiSelectListViewItem)) { hitRaw = VisualTreeHelper.GetParent(hitRaw); }
            if (hitRaw == null) { return rtn; }

            rtn = ((MultiSelectListViewItem)hitRaw).DataContext as FileSystemItem;
            return rtn;
        }
        #endregion Helpers

        private void dataGrid_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // Each press starts with dragging disarmed. Only a press on an already selected item
            // arms it again below.
            this.mouseIsFileDragging = false;
            // Blank space or a header usually has no FileSystemItem as its DataContext, so
            // clickedItem is null there.
            var clickedItem = (e.OriginalSource as FrameworkElement)?.DataContext as FileSystemItem;

            // double-click
            if (e.ClickCount == 2) {

                // A double press opens the clicked item here, regardless of which item is
                // currently selected.
                if (clickedItem != null) { clickedItem.ActivateDirectory(false); }

                // Resets the rename counter and handles the event, so the double press neither
                // counts toward a rename nor reaches the grid.
                WillEditOnMouseUp = 0;
                e.Handled = true; 
            }

            // single-click
            if (e.ClickCount == 1 && !MPUtilities.CtrlOrShiftPressed) {
                // Clicked on the blank space below a directory with items
                if (clickedItem == null) { dataGrid.SelectedItem = clickedItem; }

                // UNSELECT ON ClickUp ONLY (otherwise an item is deslected when dragging...
                // clicking on an unselected item DOES NOT allow a subsiquent drag/drop without first selecting the item...
                // Clicked on previously unselected item
                if (SelectedItems?.Contains(clickedItem) != true) { dataGrid.SelectedItem = clickedItem; }
                // Clicked on previously selected item
                else {
                    // A left press on an item that is already selected arms dragging and keeps the
                    // existing selection, so a multi-selection can be dragged as a whole.
                    if (e.ChangedButton == MouseButton.Left && clickedItem != null) {
                        if (SelectedItems?.Contains(clickedItem) == true) {
                            this.mouseIsFileDragging = true;
                            // Moves the current cell to column 0 unless the counter has reached 2
                            // on a renameable item. Trace for one item: the first click selects it
                            // and its mouse-up sets the counter to 1; the second click's mouse-up
                            // sets it to 2; the third press skips this move and leaves the current
                            // cell where the grid puts it.
                            if (WillEditOnMouseUp != 2 || SelectedItem?.CanBeRenamed != true) { dataGrid.CurrentCell = new DataGridCellInfo(this.SelectedItem, dataGrid.Columns[0]); }
                            // With several items selected, the press is handled, so the grid does
                            // not collapse the selection to this item; dataGrid_PreviewMouseUp
                            // does that if no drag follows.
                            if (SelectedItems?.Count > 1) { e.Handled = true; }
                        }
                    }
                }
            }
            // Every press is forwarded to the drag helper, including presses handled above.
            IEDragHelper.Handle_PreviewMouseButtomDown(dataGrid, e);
        }
        private void dataGrid_DragEnter(object sender, DragEventArgs e)
        {
            var target = (e.OriginalSource as FrameworkElement)?.DataContext as FileSystemItem;
            // Drops onto a file or onto empty space target the current folder. Only a directory
            // under the pointer becomes the target. DragOver and Drop below use the same rule.
            if (target?.IsDirectory != true) { target = CurrentParentFSI; }

            IEDragHelper.Handle_DragEnter(target, e);
        }
        // Decorate mouse pointer on user over dir
        private void dataGrid_DragOver(object sender, DragEventArgs e)
        {
            var p = e.GetPosition(dataGrid);
            var target = (e.OriginalSource as FrameworkElement)?.DataContext as FileSystemItem;
            if (target?.IsDirectory != true) { target = CurrentParentFSI; }

            IEDragHelper.Handle_DragOver(dataGrid, target, e);
        }
        private void dataGrid_Drop(object sender, DragEventArgs e)
        {
            var target = (e.OriginalSource as FrameworkElement)?.DataContext as FileSystemItem;
            if (target?.IsDirectory != true) { target = CurrentParentFSI; }

            IEDragHelper.Handle_OnDrop(target, e);
        }
        private void dataGrid_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            // Send us on our merry way
            if (e.LeftButton == MouseButtonState.Pressed && mouseIsFileDragging)
            {
                var p = e.GetPosition(dataGrid);
                // The whole current selection is dragged, not just the item under the pointer.
                IEDragHelper.Handle_OnMouseMove(this.SelectedItems, dataGrid, e);
            }
        }
        private void dataGrid_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            // Reacts only to a plain single left click, with no Ctrl or Shift held.
            if (e.ChangedButton == MouseButton.Left &&
                e.LeftButton == MouseButtonState.Released && 
                e.ClickCount == 1 && !IEDragHelper.CtrlOrShiftPressed)
            {
                var mouseUpItem = (e.OriginalSource as FrameworkElement)?.DataContext as FileSystemItem;

                // Counts repeated clicks on the single selected item. When the counter is at 2 and
                // the item can be renamed, it goes back to 0 on this release; otherwise it
                // increases.
                if (SelectedItem == mouseUpItem)
                {
                    if (SelectedItems?.Count == 1)
                    {
                        if (this.WillEditOnMouseUp == 2 && mouseUpItem.CanBeRenamed) { WillEditOnMouseUp = 0; }
                        else { WillEditOnMouseUp++; }
                    }
                }

                // A press on one item of a multi-selection that ends without a drag reduces the
                // selection to that item on release.
                if (mouseIsFileDragging)
                {
                    if (SelectedItems?.Count > 1)
                    {
                        if (SelectedItems?.Contains(mouseUpItem) == true) { dataGrid.SelectedItem = mouseUpItem; }
                    }
                }
            }

            // Disarms dragging after every release, whatever the button or modifiers.
            this.mouseIsFileDragging = false;
        }
        #endregion

        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Any selection change restarts the click count toward a rename.
            WillEditOnMouseUp = 0;
            // Cast throws if the grid ever holds an item that is not a FileSystemItem.
            this.SelectedItems = dataGrid.SelectedItems.Cast<FileSystemItem>().ToList();
            // Cancels an edit in progress, so a rename never carries over to a newly selected row.
            dataGrid.CancelEdit();
        }

        #region Export Buttons
        private void ExportEntirePhotoLibrary_Click(object sender, RoutedEventArgs e)
        {
            // Stops when the registration check returns true.
            if (RegistrationManager.AssertRegistrationRequired(false, "Photo Library Transfer")) { return; }

            // *** we are gonna export all recognized photo albums + anything not contained in an album (but checks that the item isn't in the list already)
            var photosRoot = CurrentParentFSI.NearestAncestorOfType(FSItemType.PhotosRoot);
            // Throws if the folder has no PhotosRoot ancestor. The button is meant for photo
            // folders only.
            Ensure.That(photosRoot).IsNotNull();
            // The result holds every album, then each root child that is not one of them and that
            // no album contains. Example: albums A{x} and B{y} with root children A, B, x, y and w
            // give A, B, w.
            var rtn = photosRoot.NavbarChildren.ToList();

            // Contains relies on FileSystemItem equality. Only direct album children count as
            // covered, so items nested deeper would be exported again at the top level.
            rtn.AddRange(
                photosRoot.Children.Where(x => !rtn.Contains(x) && !rtn.Any(a => a.Children.Contains(x))).ToList()
            );

            // ExportItems creates a sub-folder with this name under the folder the user picks.
            ExportItems(rtn, "Photos Libary - " + photosRoot.DeviceName);
        }

        private void ExportCurrentDirectory_Click(object sender, RoutedEventArgs e)
        {
            // *** ALBUM TRANSFER REQUIRES REGISTRATION
            if (this.ExportEntirePhotoLibraryBtnVisible && RegistrationManager.AssertRegistrationRequired(false, "Photo Album Export")) { return; }
            // Exports the folder itself as a single item, so the copy keeps the folder and not
            // just its contents.
            ExportItems(new List<FileSystemItem>() { CurrentParentFSI });
        }
        private void ExportSelectedItems_Click(object sender, RoutedEventArgs e)
        {
            // *** PHOTO TRANSFER REQUIRES REGISTRATION
            if (this.ExportEntirePhotoLibraryBtnVisible && RegistrationManager.AssertRegistrationRequired(false, "Photo Transfer")) { return; }
            // Passes the selection as it stands. ExportItems drops the unavailable items.
            ExportItems(this.SelectedItems);
        }

        private void ExportItems(List<FileSystemItem> items, string newDirectoryName = null)
        {
            try
            {
                var fbd = new System.Windows.Forms.FolderBrowserDialog
                {
                    Description = "Select destination folder",
                    ShowNewFolderButton = true
                };

                // Cancelling the dialog ends the export without creating anything.
                if (fbd.ShowDialog() != System.Windows.Forms.DialogResult.OK) { return; }

                var dir = fbd.SelectedPath;

                // If a new directory name is set, create the directory
                if (!string.IsNullOrEmpty(newDirectoryName))
                {
                    // The name is sanitised before use as a path segment, because it can contain
                    // the device name.
                    dir = System.IO.Path.Combine(dir, newDirectoryName.SanitizeFilename());

                    if (!System.IO.File.Exists(dir))
                    {
                        // CreateDirectory also creates any missing parent folders and leaves an
                        // existing directory untouched.
                        System.IO.Directory.CreateDirectory(dir);
                    }
                }

                // remove items that are not available
                var itemsToExport = items.Where(i => i.IsAvailable).ToList();

                // Starts the copy to dir at once. The three other arguments are passed as null.
                var copy = new UserActionCopy(null, itemsToExport, null, dir, null);
                copy.Start();
            }
            catch(Exception ex)
            {
                // Any failure, from the dialog, the directory creation or the copy setup, is shown
                // as a snack message instead of propagating.
                Snack.QueueMessage(ex, true);
            }
        }
        #endregion Export Buttons

        #region Context Menu

        #region Open
        /// <summary>
        /// Open applies only when exactly one item is selected and that item handles it.
        /// </summary>
        public bool CtxEnabled_Open => SelectedItems?.Count == 1 ? SelectedItem?.HandlesContextMenu_Open == true : false;
        #endregion Open

        #region Delete
        /// <summary>
        /// Delete needs at least one selected item, and every selected item must handle it.
        /// </summary>
        public bool CtxEnabled_Delete => SelectedItems?.Count >= 1 ? SelectedItems.All(x => x.HandlesContextMenu_Delete) : false;
        /// <summary>
        /// With one selected item this reads "Delete 'name'". With no SelectedItem it reads "Delete
        /// items". Otherwise the count goes through ToQuantityNumericOrNone.
        /// </summary>
        public string Ctx_Delete_Str => "Delete " + (SelectedItems?.Count == 1 || SelectedItem == null ? (SelectedItem != null ? "'" + SelectedItem.DisplayName + "'" : "items") : "item".ToQuantityNumericOrNone(SelectedItems?.Count ?? 0));
                #endregion Delete

        #region New Folder
        /// <summary>
        /// New Folder is offered only when nothing is selected. A null selection counts as nothing
        /// selected.
        /// </summary>
        public bool CtxEnabled_NewFolder => SelectedItems?.Count > 0 ? false : CurrentParentFSI?.HandlesContextMenu_NewFolder ?? false;
        #endregion New Folder

        #region Add Files
        /// <summary>
        /// A single selected item that accepts files receives them. In every other case the current
        /// folder does.
        /// </summary>
        public FileSystemItem AddFilesTarget => SelectedItems?.Count == 1 && SelectedItem?.HandlesContextMenu_AddFiles == true ? SelectedItem : CurrentParentFSI;
        public bool CtxEnabled_AddFiles => AddFilesTarget?.HandlesContextMenu_AddFiles ?? false;
        #endregion Add Files

        #region Export To
        /// <summary>
        /// Same rule as Delete: every selected item must support export to a destination.
        /// </summary>
        public bool CtxEnabled_ExportToDestination => SelectedItems?.Count >= 1 ? SelectedItems.All(x => x.HandlesContextMenu_ExportToDestination) : false;
        /// <summary>
        /// Uses the same wording rule as Ctx_Delete_Str, with " to PC..." appended.
        /// </summary>
        public string Ctx_ExportToDestination_Str => "Export " + (SelectedItems?.Count == 1 || SelectedItem == null ? (SelectedItem != null ? "'" + SelectedItem.DisplayName + "'" : "items") : "item".ToQuantityNumericOrNone(SelectedItems?.Count ?? 0)) + " to PC...";
        #endregion Export To

        #region Reveal
        /// <summary>
        /// Reveals the selection, or the folder itself when nothing is selected.
        /// </summary>
        public List<FileSystemItem> RevealTarget => SelectedItems?.Count > 0 ? SelectedItems : new List<FileSystemItem>() { CurrentParentFSI };
        public bool CtxEnabled_Reveal => RevealTarget.All(x => x.HandlesContextMenu_ViewInExplorer);
        #endregion Reveal

        #region Bookmark
        /// <summary>
        /// Exactly one selected item is the target. Any other selection, for example two items,
        /// targets the current folder, so bookmarking and mounting then act on the folder.
        /// </summary>
        public FileSystemItem SelectedItemOrParent => !(SelectedItems?.Count == 1 && SelectedItem != null) ? CurrentParentFSI : SelectedItem;
        public bool CtxEnabled_Bookmark => this.SelectedItemOrParent?.HandlesContextMenu_ToggleBookmark  == true;
        #endregion Bookmark

        #region Rename
        public bool CtxEnabled_Rename => SelectedItems?.Count == 1 ? SelectedItem?.CanBeRenamed == true : false;
        #endregion Rename

        #region Mount
        /// <summary>
        /// A null target or a null flag both count as "will mount". Only an explicit false means
        /// unmount.
        /// </summary>
        public bool Ctx_Mount_WillMount => this.SelectedItemOrParent?.ToggleMountWillMount != false;
        /// <summary>
        /// The unmount branch is reached only with a non-null target, because a null target makes
        /// Ctx_Mount_WillMount true. That is why it can read DisplayName without ?.
        /// </summary>
        public string Ctx_Mount_Str => (!Ctx_Mount_WillMount ? "Unmount disk '" + this.SelectedItemOrParent.DisplayName + "' from system" : ("Mount " + ((this.SelectedItemOrParent == null) ? "as disk..." : "'" + this.SelectedItemOrParent.DisplayName + "' as disk..."))) ?? "";
        /// <summary>
        /// As with mounting, only an explicit false from ToggleBookmarkWillAdd switches the label
        /// to removal.
        /// </summary>
        public string Ctx_ToggleBookmark_String => this.SelectedItemOrParent?.ToggleBookmarkWillAdd != false ? "Bookmark '" + this.SelectedItemOrParent?.DisplayName + "'" : "Remove bookmark";

        /// <summary>
        /// Toggles the mount for the same target the label describes.
        /// </summary>
        private void miMount_Click(object sender, RoutedEventArgs e) => this.SelectedItemOrParent?.ToggleMoutedDisk();
        #endregion Mount

        #region Click Events

        private void dataGrid_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
        {
            
        }

        // New Folder
        private void NewFolder_Click(object sender, RoutedEventArgs e)
        {
            // Creates the folder inside a task started with Task.Factory.StartNew and selects the
            // new item. Focus is given back to the grid through the dispatcher.
            Task.Factory.StartNew(()=>
            {
                SelectedItem = CurrentParentFSI.Action_NewFolder();

                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    this.dataGrid.Focus();
                }));
            });

        }

        // Open
        private void Open_Click(object sender, RoutedEventArgs e) => SelectedItem?.ActivateDirectory(false);

        // Delete
        private void Delete_Click(object sender, RoutedEventArgs e) => IEAction.AddDeleteActionWithSourceArray(SelectedItems);

        // Refresh
        private void Refresh_Click(object sender, RoutedEventArgs e) { CurrentParentFSI?.RefreshChildren(); }

        // Add Files
        private void AddFiles_Click(object sender, RoutedEventArgs e) => AddFilesTarget.Action_AddFiles();
                
        // Export To
        private void ExportToDestination_Click(object sender, RoutedEventArgs e)
        {
            // Example: three selected items give "Select destination for exporting the 3 selected
            // files.", and one item gives its quoted name.
            var folderBrowser = new System.Windows.Forms.FolderBrowserDialog
            {
                Description = "Select destination for exporting " + (SelectedItems.Count == 1 ? "'" + SelectedItems.First().DisplayName + "'" : "the " + "selected file".ToQuantity(SelectedItems.Count))+"."
            };
            if (folderBrowser.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // Copies the whole selection as it is to the chosen folder. The other arguments
                // are null, as in ExportItems.
                var copy = new UserActionCopy(null, this.SelectedItems, null, folderBrowser.SelectedPath, null);
                copy.Start();
            }
        }

        // Reveal
        private void Reveal_Click(object sender, RoutedEventArgs e) => MPUtilities.RevealInExplorer(RevealTarget?.Select(x=>x.LocalPath).ToList());

        // Bookmark
        private void ToggleBookmark_Click(object sender, RoutedEventArgs e) => SelectedItemOrParent?.Action_ToggleBookmark();
        #endregion Click Events

        #endregion Context Menu

        #region KeyDown
        private void dataGrid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Keys typed into a TextBox, such as the rename editor, are left alone. Only the exact
            // TextBox type is skipped.
            if (e.OriginalSource?.GetType() == typeof(TextBox)) { return; }

            // Key.Enter has the same value as Key.Return, so the main Enter key matches here.
            if (e.Key.In(Key.Return, Key.Return))
            {
                this.SelectedItem?.ActivateDirectory(false);
                e.Handled = true;
            }

            if (e.Key == Key.Delete)
            {
                // The Delete key deletes only when every selected item allows it, but the key is
                // swallowed either way.
                if (this.SelectedItems?.All(x => x.HandlesContextMenu_Delete) == true) { IEAction.AddDeleteActionWithSourceArray(this.SelectedItems); }
                
                e.Handled = true;
            }

            // Remove edit on <F2> hit
            if (this.dataGrid.CurrentCell.Column == this.dataGrid.Columns[1] && this.dataGrid.SelectedItem != null)
            {
                // Any key that reaches this point moves the current cell from column 1 back to
                // column 0, so the grid's own key handling then acts on column 0 instead of column
                // 1.
                dataGrid.CurrentCell = new DataGridCellInfo(this.SelectedItem, dataGrid.Columns[0]);
            }
        }

        private void Rename_Click(object sender, RoutedEventArgs e)
        {
            // Focuses the grid and points the current cell at column 1 of the selected row,
            // because BeginEdit edits the current cell.
            this.dataGrid.Focus();
            dataGrid.CurrentCell = new DataGridCellInfo(this.SelectedItem, dataGrid.Columns[1]);

            // Items that cannot be renamed only get the current cell moved. No edit starts.
            if (SelectedItem?.CanBeRenamed == true)
            {
                this.dataGrid.BeginEdit();
            }
        }

        #endregion KeyDown

        private void btnCenter_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Runs the action that belongs to the current error display. Any exception it
                // throws is shown as a snack message.
                this.CurrentParentFSI?.LoadErrorDisplayContent?.ButtonAction();
            }
            catch(Exception ex)
            {
                Snack.QueueMessage(ex, true);
            }
        }
    }
}
