/*
 * Lists media tracks in a ListView laid out by a GridView, and ties that list to the rest of the
 * media view through ParentMediaControl, which must be set before any event fires. Selecting rows
 * previews the first selected track and refreshes the parent's menu state. Double-clicks and the
 * Preview menu item start playback in that same preview control. Header clicks sort the list and
 * menu items add or remove columns. Drag-and-drop is handed to IEDragHelper with a target taken
 * from the row under the pointer, and the export menu items forward to ParentMediaControl.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Input;
using System.Windows.Threading;
using iExplorer.Utilities;
using Odyssey;


namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEMediaDetailsControl.xaml
    /// </summary>
    internal partial class IEMediaDetailsControl : IECenterViewAreaUserControl
    {
        #region For List Column Sorting
        /// <summary>
        /// The header last clicked and the arrow adorner drawn on it stay null until the first
        /// sort, and SortMediaColumn reads the adorner's direction to decide whether the next click
        /// on the same header reverses the order.
        /// </summary>
        private GridViewColumnHeader _CurSortCol = null;
        private SortAdorner _CurAdorner = null;
        #endregion

        
        public IEMediaControl ParentMediaControl { get; set; }

        #region For Visibility Modifications
        /// <summary>
        /// Parallel arrays: the menu header text at index j selects the column at index j, so both
        /// must keep nine entries in matching order.
        /// </summary>
        string[] mediaColumnHeaders;
        GridViewColumn[] mediaColumns;
        #endregion



        public IEMediaDetailsControl()
        {
            InitializeComponent();


            mediaColumnHeaders = new string[9];

            mediaColumnHeaders[0] = "iTunes";
            mediaColumnHeaders[1] = "Artist";
            mediaColumnHeaders[2] = "Title";
            mediaColumnHeaders[3] = "Album";
            mediaColumnHeaders[4] = "Genre";
            mediaColumnHeaders[5] = "Rating";
            mediaColumnHeaders[6] = "Time";
            mediaColumnHeaders[7] = "Plays";
            mediaColumnHeaders[8] = "File Type";


            // Columns are captured once here while all of them are still in the grid, so a column
            // removed later can be added back from this array.
            mediaColumns = new GridViewColumn[9];

            // Columns follow XAML order (iTunes, Title, Artist...), while mediaColumnHeaders has
            // Artist at 1 and Title at 2, so those two are taken crosswise.
            mediaColumns[0] = iEFSIMediaTrackGridView.Columns[0];
            mediaColumns[1] = iEFSIMediaTrackGridView.Columns[2];
            mediaColumns[2] = iEFSIMediaTrackGridView.Columns[1];
            mediaColumns[3] = iEFSIMediaTrackGridView.Columns[3];
            mediaColumns[4] = iEFSIMediaTrackGridView.Columns[4];
            mediaColumns[5] = iEFSIMediaTrackGridView.Columns[5];
            mediaColumns[6] = iEFSIMediaTrackGridView.Columns[6];
            mediaColumns[7] = iEFSIMediaTrackGridView.Columns[7];
            mediaColumns[8] = iEFSIMediaTrackGridView.Columns[8];
        }
        
        private void SelectedFSIsChanged(List<IEFSIMediaTrack> currentSelection, object sender)
        {
            // An empty selection leaves the preview unchanged, and with several rows selected only
            // the first one is previewed.
            if (currentSelection.Count > 0)
            {
                IEFileSystemItem fsi = currentSelection[0];

                ParentMediaControl.ParentTabItemControl.previewControl.PreviewFileSystemItem(fsi);
            }
        }

        private void iEFSIMediaTrackListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            List<IEFSIMediaTrack> fsis = new List<IEFSIMediaTrack>();

            foreach (IEFSIMediaTrack fsi in iEFSIMediaTrackListView.SelectedItems)
            {
                fsis.Add(fsi);
            }

            SelectedFSIsChanged(fsis, this);

            // Menu items whose enabled state depends on the selection are refreshed on every
            // change, including a change to no selection.
            ParentMediaControl.UpdateMenuItemsEnabledStatus();
        }

        private void iEFSIMediaTrackListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            IEFileSystemItem fsi = (IEFileSystemItem)iEFSIMediaTrackListView.SelectedItem;

            // With nothing selected a double-click does nothing; otherwise playback starts in the
            // preview control that the selection handler has just pointed at the first selected
            // track.
            if (fsi != null)
            {
                ParentMediaControl.ParentTabItemControl.previewControl.ctrl_mediaPreviewControl.BeginPreviewPlayback();
            }
        }

        private void SortMediaColumn(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader currentHeader = sender as GridViewColumnHeader;
            // The sort property comes from the header's Tag (the property of the track item the column shows).
            string sortBy = currentHeader.Tag as string;

            // Only one column is sorted at a time, so the old arrow and every existing sort
            // description are removed before the new ones are added.
            if (_CurSortCol != null)
            {
                AdornerLayer.GetAdornerLayer(_CurSortCol).Remove(_CurAdorner);
                iEFSIMediaTrackListView.Items.SortDescriptions.Clear();
            }

            // A different header always starts ascending and the same header flips. For example,
            // clicking Artist three times gives ascending, descending, ascending, because the
            // third click sees Descending on the adorner and keeps the default.
            ListSortDirection newDir = ListSortDirection.Ascending;
            if (_CurSortCol == currentHeader && _CurAdorner.Direction == newDir)
            {
                newDir = ListSortDirection.Descending;
            }

            _CurSortCol = currentHeader;
            _CurAdorner = new SortAdorner(_CurSortCol, newDir);
            AdornerLayer.GetAdornerLayer(_CurSortCol).Add(_CurAdorner);
            iEFSIMediaTrackListView.Items.SortDescriptions.Add(new SortDescription(sortBy, newDir));
        }

        private void ToggleMediaColumnVisibility(object sender, RoutedEventArgs e)
        {
            int j = 0;

            MenuItem clickedMI = sender as MenuItem;

            // The clicked menu item's header text is compared with each entry. For example,
            // "Title" matches at j = 2, which maps to grid column 1. A header that matches nothing
            // changes no column.
            foreach (string header in mediaColumnHeaders)
            {
                if (clickedMI.Header.ToString() == header)
                {
                    // For a checkable menu item, IsChecked already holds the new state when Click
                    // fires, so checked means show. Add appends, so a column shown again lands at
                    // the right end rather than in its first position.
                    if (clickedMI.IsChecked == true)
                    {
                        iEFSIMediaTrackGridView.Columns.Add(mediaColumns[j]);
                    }
                    else
                    {
                        iEFSIMediaTrackGridView.Columns.Remove(mediaColumns[j]);
                    }

                    break;
                }

                j++;
            }
        }
        


        private Point startPoint;

        #region Multi Select Drag Support - For ListView, GridView, and TreeView
        private void ListView_PreviewMouseButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Store the mouse position
            startPoint = e.GetPosition(iEFSIMediaTrackListView);

            IEDragHelper.Handle_PreviewMouseButtomDown(iEFSIMediaTrackListView, e);
        }

        /// <summary>
        /// Returns the track under a point in the list, or null when the point hits no row, such as
        /// blank space below the last item.
        /// </summary>
        private IEFileSystemItem GetFSIAtPoint(ListView lv, Point p)
        {
            IEFileSystemItem fsi = null;

            HitTestResult result = VisualTreeHelper.HitTest(lv, p);

            if (result != null)
            {
                DependencyObject dObj = result.VisualHit;

                if (dObj != null)
                {
                    // Walks up from the visual that was hit, such as text or a cell border, to the
                    // row container; the exact type test stops only at MultiSelectListViewItem
                    // itself, not at a type derived from it.
                    while (dObj != null && dObj.GetType() != typeof(MultiSelectListViewItem))
                    {
                        dObj = VisualTreeHelper.GetParent(dObj);
                    }

                    if (dObj != null)
                    {
                        MultiSelectListViewItem mslvi = dObj as MultiSelectListViewItem;

                        fsi = mslvi.DataContext as IEFileSystemItem;
                    }
                }
            }

            return fsi;
        }

        private void ListView_DragOver(object sender, DragEventArgs e)
        {
            Point p = e.GetPosition(iEFSIMediaTrackListView);

            IEFileSystemItem fsi = GetFSIAtPoint(iEFSIMediaTrackListView, p);

            // A directory row is the drop target; a file row or blank space falls back to the item
            // the parent reports as current. DragEnter and Drop use the same rule, so the target
            // stays consistent from hover to drop.
            if (fsi == null || fsi.IsDirectory == false)
            {
                fsi = ParentMediaControl.getCurrentFSI();
            }

            IEDragHelper.Handle_DragOver(iEFSIMediaTrackListView, fsi, e);
        }

        private void ListView_DragEnter(object sender, DragEventArgs e)
        {
            IEFileSystemItem fsi = GetFSIAtPoint(iEFSIMediaTrackListView, e.GetPosition(this.iEFSIMediaTrackListView));

            if (fsi == null || fsi.IsDirectory == false)
            {
                fsi = ParentMediaControl.getCurrentFSI();
            }

            IEDragHelper.Handle_DragEnter(fsi, e);
        }

        private void ListView_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            // A drag is offered only while the left button is held, and the whole current
            // selection is handed over, so dragging one row of a multi-selection drags them all.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Point mousePos = e.GetPosition(iEFSIMediaTrackListView);

                List<IEFileSystemItem> fsis = SelectedItems;

                IEDragHelper.Handle_OnMouseMove(fsis, iEFSIMediaTrackListView, e);
            }
        }

        private void ListView_Drop(object sender, DragEventArgs e)
        {
            IEFileSystemItem fsi = GetFSIAtPoint(iEFSIMediaTrackListView, e.GetPosition(this.iEFSIMediaTrackListView));

            if (fsi == null || fsi.IsDirectory == false)
            {
                fsi = ParentMediaControl.getCurrentFSI();
            }

            IEDragHelper.Handle_OnDrop(fsi, e);
        }
        #endregion


        /// <summary>
        /// Copies the selection into a new list on each call, so callers may change the result
        /// without affecting the ListView.
        /// </summary>
        private List<IEFileSystemItem> SelectedItems
        {
            get
            {
                List<IEFileSystemItem> list = new List<IEFileSystemItem>();

                foreach (IEFileSystemItem phoneItem in iEFSIMediaTrackListView.SelectedItems)
                {
                    list.Add(phoneItem);
                }

                return list;
            }
        }

        private void ListView_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            IEFileSystemItem fsi = GetFSIAtPoint(iEFSIMediaTrackListView, e.GetPosition(iEFSIMediaTrackListView));

            List<IEFileSystemItem> selectedItems = SelectedItems;
            // Right-clicking a row outside the selection makes it the only selected row, so the
            // context menu acts on it, while right-clicking inside the selection keeps it. On
            // blank space fsi is null, which is never contained, so the selection is cleared.
            if (selectedItems.Contains(fsi) == false)
            {
                iEFSIMediaTrackListView.SelectedItem = fsi;
            }
        }

        private void mi_Preview_Click(object sender, RoutedEventArgs e)
        {
            ParentMediaControl.ParentTabItemControl.previewControl.ctrl_mediaPreviewControl.BeginPreviewPlayback();
        }

        private void mi_Copy_Click(object sender, RoutedEventArgs e)
        {

        }

        private void mi_ExportToFolder_Click(object sender, RoutedEventArgs e)
        {
            ParentMediaControl.TransferSelectedToFolder();
        }

        private void mi_ExportToITunes_Click(object sender, RoutedEventArgs e)
        {
            ParentMediaControl.TransferSelectedToiTunes();
        }

        private void mi_ExportEntirePlaylistToFolder_Click(object sender, RoutedEventArgs e)
        {
            ParentMediaControl.TransferEntirePlaylistToFolder();
        }

        private void mi_ExportEntirePlaylistToITunes_Click(object sender, RoutedEventArgs e)
        {
            ParentMediaControl.TransferEntirePlaylistToiTunes();
        }

        private void mi_SelectAll_Click(object sender, RoutedEventArgs e)
        {
            iEFSIMediaTrackListView.SelectAll();
        }

        private void mi_TrackInfo_Click(object sender, RoutedEventArgs e)
        {
            // The info window is one shared instance, refilled with the selected track each time
            // it is shown.
            IEMediaTrackInfoHUD tinfo = IEMediaTrackInfoHUD.SharedInstance;
            tinfo.UpdateInfo((IEFSIMediaTrack)iEFSIMediaTrackListView.SelectedItem, "");
            tinfo.Show();
        }
    }
}
