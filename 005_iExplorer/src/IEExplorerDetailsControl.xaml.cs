/*
 * Shows the contents of one folder as a multi-select list and passes user actions up to the owning
 * explorer. Selection changes and double-clicks are reported to ParentExplorer. Drag and drop is
 * handed to IEDragHelper: the drop target is the directory row under the pointer, or the folder
 * being listed when the pointer is over a file or empty space. Right-clicks choose which context
 * menu to show and adjust the selection before IEContextMenuManager updates the menu. Clicking a
 * column header sorts the list and moves a direction adorner onto that header.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Input;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows.Documents;

using iExplorer.Utilities;


namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEExplorerDetailsControl.xaml
    /// </summary>
    internal partial class IEExplorerDetailsControl : UserControl
    {
        #region properties
        /// <summary>
        /// Must be set before any list event fires, because every handler below calls into it
        /// without a null check.
        /// </summary>
        public IEExplorerControl ParentExplorer { get; set; }
        /// <summary>
        /// Holds the first selected item from the latest non-empty selection or double-click. It is
        /// not cleared when the selection empties, so UpdateFileSystemItemName can still rename the
        /// item that was last selected.
        /// </summary>
        private IEFileSystemItem currFSI = null;
        #endregion  //properties

        #region Constructor
        public IEExplorerDetailsControl()
        {
            this.InitializeComponent();
        }
        #endregion  //Constructor

        #region Event Handlers for Interacting with ListView
        private void iEFileSystemItemListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Only replaces currFSI when something is selected, so an emptied selection keeps the
            // previous item.
            if (iEFileSystemItemListView.SelectedItems.Count > 0)
            {
                currFSI = (IEFileSystemItem)iEFileSystemItemListView.SelectedItems[0];
            }
            // The selection is copied into a new list, so the explorer gets a typed list instead
            // of the ListView's own collection.
            var selectedItems = new List<IEFileSystemItem>();
            foreach (IEFileSystemItem item in iEFileSystemItemListView.SelectedItems)
            {
                selectedItems.Add(item);
            }
            this.ParentExplorer.SelectedFSIsChanged(selectedItems, this);
        }

        private void iEFileSystemItemListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (iEFileSystemItemListView.SelectedItems.Count > 0)
            {
                currFSI = (IEFileSystemItem)iEFileSystemItemListView.SelectedItems[0];
            }
            // SelectedItem is the first selected row; it is null when nothing is selected, so a
            // double-click on empty space does nothing.
            IEFileSystemItem fsi = (IEFileSystemItem)iEFileSystemItemListView.SelectedItem;
            if (fsi != null)
            {
                this.ParentExplorer.ActivateFSI(fsi, this);
            }
        }

        /// <summary>
        /// Renames the remembered item and then redraws the preview pane for it; does nothing if no
        /// item has been selected yet.
        /// </summary>
        public void UpdateFileSystemItemName(string name)
        {
            if (currFSI != null)
            {
                currFSI.DisplayName = name;

                this.ParentExplorer.ParentTabItemControl.previewControl.RefreshFileSystemItemPreview(currFSI);
            }
        }

        #endregion //Event Handlers for Interacting with ListViews

        #region Event Handlers for Drag and Drop

        private void iEFileSystemItemListView_PreviewMouseButtonDown(object sender, MouseButtonEventArgs e)
        {
            var fsi = this.GetFSIAtPoint(iEFileSystemItemListView, e.GetPosition(iEFileSystemItemListView));
            this.startPoint = e.GetPosition(iEFileSystemItemListView);

            IEDragHelper.Handle_PreviewMouseButtomDown(iEFileSystemItemListView, e);
        }

        
        /// <summary>
        /// Returns the item bound to the row under point p, or null for empty space or headers. It
        /// walks up the visual parents from the hit element until it reaches an element whose exact
        /// type is MultiSelectListViewItem, then reads that row's DataContext.
        /// </summary>
        private IEFileSystemItem GetFSIAtPoint(ListView lv, Point p)
        {
            IEFileSystemItem fsi = null;

            HitTestResult r = VisualTreeHelper.HitTest(lv, p);
            if (r != null)
            {
                DependencyObject obj = r.VisualHit;
                if (obj != null)
                {
                    // The comparison is on the exact type, so a subclass of
                    // MultiSelectListViewItem would not stop the walk.
                    while (obj != null && obj.GetType() != typeof(MultiSelectListViewItem))
                    {
                        obj = VisualTreeHelper.GetParent(obj);
                    }

                    if (obj != null)
                    {
                        fsi = (obj as MultiSelectListViewItem).DataContext as IEFileSystemItem;
                    }
                }
            }
            return fsi;
        }

        private Point startPoint;

        private void iEFileSystemItemListView_DragOver(object sender, DragEventArgs e)
        {
            Point pt = e.GetPosition(iEFileSystemItemListView);
            IEFileSystemItem target = this.GetFSIAtPoint(iEFileSystemItemListView, pt);

            // Dropping onto a file or onto empty space counts as dropping into the folder being
            // shown. Example: hovering over a file row inside a folder makes that folder the
            // target.
            if (target == null || !target.IsDirectory)
            {
                target = this.ParentExplorer.CurrentParentFSI;
            }

            IEDragHelper.Handle_DragOver(this.iEFileSystemItemListView, target, e);
        }

        private void iEFileSystemItemListView_DragEnter(object sender, DragEventArgs e)
        {
            Point pt = e.GetPosition(iEFileSystemItemListView);
            IEFileSystemItem target = this.GetFSIAtPoint(iEFileSystemItemListView, pt);

            if (target == null || !target.IsDirectory)
            {
                target = this.ParentExplorer.CurrentParentFSI;
            }

            IEDragHelper.Handle_DragEnter(target, e);
        }

        private void iEFileSystemItemListView_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            // Drag logic only runs while the left button is held.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                List<IEFileSystemItem> selectedItesm = this.SelectedItems;


                var hitPoint = e.GetPosition(iEFileSystemItemListView);
                // The hit test uses the current pointer position, so the row is the one under the
                // mouse at this move.
                IEFileSystemItem fsi = GetFSIAtPoint(iEFileSystemItemListView, hitPoint);

                //Only drag listview items if we are dragging from a selected row.
                if (!selectedItesm.Contains(fsi))
                {
                    if (fsi != null)
                    {
                        var name = fsi.DisplayName;
                    }

                    // If the pointer is not over a selected row, that row becomes the only
                    // selection, so the drag carries it alone. Over empty space fsi is null, which
                    // clears the selection. The list is then read again to pick up the change.
                    this.iEFileSystemItemListView.SelectedItem = fsi;
                    selectedItesm = this.SelectedItems;
                }

                IEDragHelper.Handle_OnMouseMove(selectedItesm, this.iEFileSystemItemListView, e);
            }
            base.OnPreviewMouseMove(e);
        }


        private void iEFileSystemItemListView_Drop(object sender, DragEventArgs e)
        {
            Point pt = e.GetPosition(iEFileSystemItemListView);
            IEFileSystemItem target = this.GetFSIAtPoint(iEFileSystemItemListView, pt);

            // Same fallback as in DragOver, so the folder that was highlighted while hovering is
            // the one that receives the drop.
            if (target == null || !target.IsDirectory)
            {
                target = this.ParentExplorer.CurrentParentFSI;
            }

            IEDragHelper.Handle_OnDrop(target, e);
        }


        #endregion  //Event Handlers for Drag and Drop
        #region context menu
        /// <summary>
        /// Builds a new typed list on every read, so callers may change it without affecting the
        /// ListView.
        /// </summary>
        private List<IEFileSystemItem> SelectedItems
        {
            get
            {
                var selectedItesm = new List<IEFileSystemItem>();
                foreach (IEFileSystemItem item in iEFileSystemItemListView.SelectedItems)
                {
                    selectedItesm.Add(item);
                }
                return selectedItesm;
            }
        }

        private void iEFileSystemItemListView_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            Point pt = e.GetPosition(iEFileSystemItemListView);
            IEFileSystemItem target = this.GetFSIAtPoint(iEFileSystemItemListView, pt);
            // A null target means the click landed outside every row.
            if (target == null)
            {

                //Preview was clicked in empty space, so no row was hit. So show the parent FSI context menu.

                this.iEFileSystemItemListView.ContextMenu = this.ParentExplorer.ParentTabItemControl.ParentWindow.SelectedFSIDirectory.ContextMenu;
            }
            else
            {
                this.iEFileSystemItemListView.ContextMenu = target.ContextMenu;
            }

            var selectedItesm = this.SelectedItems;

            //Only select the hit item if we didnt right clikc on one of the selected itesm.
            if (!(selectedItesm.Contains(target)))
            {
                this.iEFileSystemItemListView.SelectedItem = target;
            }

            // SelectedItems is read again here, after the selection change above, so the menu
            // reflects the final selection.
            IEContextMenuManager.UpdateContextMenuWithFSI(this.SelectedItems,this.ParentExplorer.CurrentParentFSI);
        }
        #endregion //context mneu

        #region UtilityFunctions
        //walk up the visual tree to find base type T
        private static T FindAnchestor<T>(DependencyObject current)
            where T : DependencyObject
        {
            // Checks current itself first, so a node of type T is returned unchanged. Returns null
            // once the visual root is passed without a match.
            do
            {
                if (current is T)
                {
                    return (T)current;
                }
                current = VisualTreeHelper.GetParent(current);
            } while (current != null);
            return null;
        }
        #endregion //UtilityFunctions

        /// <summary>
        /// The header currently sorted on and its arrow adorner. They are always set together in
        /// SortColumn, so _CurAdorner is non-null whenever _CurSortCol is.
        /// </summary>
        private GridViewColumnHeader _CurSortCol = null;
        private SortAdorner _CurAdorner = null;

        private void SortColumn(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader column = sender as GridViewColumnHeader;
            // The header's Tag must hold the name of the item property to sort by.
            String sortBy = column.Tag as String;
            if (_CurSortCol != null)
            {
                // Removing the old arrow and clearing the sort before adding the new ones keeps at
                // most one sort key and one arrow.
                AdornerLayer.GetAdornerLayer(_CurSortCol).Remove(_CurAdorner);
                iEFileSystemItemListView.Items.SortDescriptions.Clear();
            }

            ListSortDirection newDir = ListSortDirection.Ascending;
            // Clicking the same ascending header flips it to descending. Any other click sorts
            // ascending. Example: Name, Name, Name gives ascending, descending, ascending; Name
            // then Size gives ascending Size.
            if (_CurSortCol == column && _CurAdorner.Direction == newDir)
                newDir = ListSortDirection.Descending;

            _CurSortCol = column;
            _CurAdorner = new SortAdorner(_CurSortCol, newDir);
            AdornerLayer.GetAdornerLayer(_CurSortCol).Add(_CurAdorner);
            iEFileSystemItemListView.Items.SortDescriptions.Add(
                                              new SortDescription(sortBy, newDir));
        }
    }
}
