/*
 * Lists voicemails in a data grid, previews the first selected one through the parent control's
 * preview, lets menu items hide and show columns, and supports dragging rows out as file-system
 * items. Each drag item is a new IEFSIVoicemailItem built on the parent's vmRootFSI. A mouse press
 * goes to the drag helper first and keeps a multi-selection intact; a move with the left button
 * down picks the items to drag. ParentVoicemailControl must be set before any selection or mouse
 * event arrives, since these handlers read it.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using iExplorer.Database_Parsing.Backups.Voicemail;
using iExplorer.Utilities;

namespace iExplorer
{
    internal partial class IEVoicemailDetailsControl : IECenterViewAreaUserControl
    {
        /// <summary>
        /// Parallel to voicemailColumns: the header at index i names the column at index i.
        /// </summary>
        private string[] voicemailColumnHeaders;
        /// <summary>
        /// Keeping the column objects lets a removed column be added back later.
        /// </summary>
        private DataGridColumn[] voicemailColumns;
        private Point startPoint;

        public IEVoicemailControl ParentVoicemailControl { get; set; }

        public IEVoicemailDetailsControl()
        {
            InitializeComponent();

            voicemailColumnHeaders = new string[3];
            voicemailColumnHeaders[0] = "Contact";
            voicemailColumnHeaders[1] = "Date";
            voicemailColumnHeaders[2] = "Duration";

            // Captures the grid's first three columns in XAML order, so the grid needs at least
            // three columns when it is built.
            voicemailColumns = new DataGridColumn[3];
            voicemailColumns[0] = voicemailsDataGrid.Columns[0];
            voicemailColumns[1] = voicemailsDataGrid.Columns[1];
            voicemailColumns[2] = voicemailsDataGrid.Columns[2];
        }

        private void voicemailsDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            List<IEVoicemailItem> selection = new List<IEVoicemailItem>();
            foreach (IEVoicemailItem item in voicemailsDataGrid.SelectedItems)
            {
                selection.Add(item);
            }
            SelectedVoicemailChanged(selection, this);
        }

        public void SelectedVoicemailChanged(List<IEVoicemailItem> currentSelection, object sender)
        {
            // An empty selection leaves the preview as it was.
            if (currentSelection.Count > 0)
            {
                ParentVoicemailControl.ParentTabItemControl.previewControl.PreviewVoicemail(null, currentSelection[0]);
            }
        }

        private void voicemailsDataGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
        }

        /// <summary>
        /// Matches the menu item's header text against voicemailColumnHeaders; for example "Date"
        /// gives index 1, and voicemailColumns[1] is added or removed. Columns.Add appends, so a
        /// column shown again ends up last. A header that matches nothing changes no column.
        /// </summary>
        private void ToggleVoicemailDataGridColumn(object sender, RoutedEventArgs e)
        {
            int index = 0;
            MenuItem menuItem = sender as MenuItem;
            foreach (string header in voicemailColumnHeaders)
            {
                if (menuItem.Header.ToString() == header)
                {
                    if (menuItem.IsChecked)
                    {
                        voicemailsDataGrid.Columns.Add(voicemailColumns[index]);
                    }
                    else
                    {
                        voicemailsDataGrid.Columns.Remove(voicemailColumns[index]);
                    }
                    return;
                }
                index++;
            }
        }

        private void voicemailsDataGrid_PreviewMouseButtonDown(object sender, MouseButtonEventArgs e)
        {
            GetFSIAtPoint(voicemailsDataGrid, e.GetPosition(voicemailsDataGrid));
            startPoint = e.GetPosition(voicemailsDataGrid);
            IEDragHelper.Handle_PreviewMouseButtomDown(voicemailsDataGrid, e);

            // Keep a multi-selection intact when pressing on an already selected row
            DependencyObject source = (DependencyObject)e.OriginalSource;
            // Walks up the visual tree from the pressed element to its row, if there is one.
            while (source != null && !(source is DataGridRow))
            {
                source = VisualTreeHelper.GetParent(source);
            }

            DataGridRow row = source as DataGridRow;
            // The press is marked handled only on a row that is already selected, so the grid does
            // not shrink the selection to that row and the drag carries every selected row. A
            // press anywhere else gets normal selection.
            if (row != null && voicemailsDataGrid.SelectedItems.Contains(row.Item))
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Returns null when the point is not over a row or the row's DataContext is not an
        /// IEVoicemailItem; otherwise it returns a new wrapper on each call.
        /// </summary>
        private IEFileSystemItem GetFSIAtPoint(DataGrid lv, Point p)
        {
            IEVoicemailItem voicemailItem = null;
            HitTestResult hitResult = VisualTreeHelper.HitTest(lv, p);
            if (hitResult != null)
            {
                DependencyObject hitObject = hitResult.VisualHit;
                while (hitObject != null && hitObject.GetType() != typeof(DataGridRow))
                {
                    hitObject = VisualTreeHelper.GetParent(hitObject);
                }
                if (hitObject != null)
                {
                    voicemailItem = ((DataGridRow)hitObject).DataContext as IEVoicemailItem;
                }
            }

            IEFileSystemItem fsi = null;
            if (voicemailItem != null)
            {
                fsi = new IEFSIVoicemailItem(ParentVoicemailControl.vmRootFSI, voicemailItem);
            }
            return fsi;
        }

        private void voicemailsDataGrid_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                List<IEFileSystemItem> dragItems = SelectedItems;
                Point position = e.GetPosition(voicemailsDataGrid);
                IEFileSystemItem itemAtPoint = GetFSIAtPoint(voicemailsDataGrid, position);
                // dragItems holds new wrappers, so whether Contains finds a match depends on how
                // IEFSIVoicemailItem defines equality.
                if (!dragItems.Contains(itemAtPoint))
                {
                    voicemailsDataGrid.SelectedItem = itemAtPoint;
                    List<IEFileSystemItem> newSelection = SelectedItems;
                    // Unregistered copies drag at most one item: GetRange(0, Math.Min(1, count))
                    // gives an empty list for 0 selected and one item for 3.
                    if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
                    {
                        dragItems = newSelection.GetRange(0, Math.Min(1, newSelection.Count));
                    }
                    else
                    {
                        dragItems = newSelection;
                    }
                }
                IEDragHelper.Handle_OnMouseMove(dragItems, voicemailsDataGrid, e);
            }
            base.OnPreviewMouseMove(e);
        }

        /// <summary>
        /// Rebuilt on every read, one new wrapper per selected grid row, in the grid's selection
        /// order.
        /// </summary>
        private List<IEFileSystemItem> SelectedItems
        {
            get
            {
                List<IEFileSystemItem> items = new List<IEFileSystemItem>();
                foreach (IEVoicemailItem voicemailItem in voicemailsDataGrid.SelectedItems)
                {
                    IEFSIVoicemailItem fsi = new IEFSIVoicemailItem(ParentVoicemailControl.vmRootFSI, voicemailItem);
                    items.Add(fsi);
                }
                return items;
            }
        }
    }
}
