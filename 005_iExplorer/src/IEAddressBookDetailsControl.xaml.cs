/*
 * Displays an address book's groups and their members in two grids, previews the selected person,
 * and starts drags of the selected people. Choosing a group makes its members the people grid's
 * source and selects the first one. That selection then runs the person handler, which wraps the
 * person in a file-system item and sends it to the shared preview control. Mouse-down records the
 * press point and hands the event to the drag helper. Mouse-move with the left button down builds
 * the wrapped selection and passes it to the drag helper. Every wrapper is built from the person's
 * database's backup root address book item.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Data.SQLite;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEAddressBookDetailsControl.xaml
	/// </summary>
	internal partial class IEAddressBookDetailsControl : IECenterViewAreaUserControl
	{
        public IEAddressBookControl ParentAddressBookControl { get; set; }

       public IEAddressBookDetailsControl()
		{
			this.InitializeComponent();
		}

        private void groupsDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The `as` cast yields null when the selection is cleared or is not a group, and then
            // the people grid keeps its current source.
            ABGroup currentGroup = groupsDataGrid.SelectedItem as ABGroup;

            if (currentGroup != null)
            {
                this.personsDataGrid.ItemsSource = currentGroup.members;

                // Selecting index 0 raises personsDataGrid_SelectionChanged, so the preview
                // follows a group change; an empty group leaves nothing selected and the preview
                // unchanged.
                if (this.personsDataGrid.Items.Count > 0)
                {
                    this.personsDataGrid.SelectedIndex = 0;
                }
            }
        }
        #region Drag and Drop stuff...

        /// <summary>
        /// Set on each mouse press over the people grid, in the grid's own coordinates.
        /// </summary>
        private Point startPoint = new Point(0, 0);

        private void personsDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ABPerson currentPerson = this.personsDataGrid.SelectedItem as ABPerson;

            if (currentPerson != null)
            {
                // The wrapper's parent is the address book item of the backup that the person's
                // database came from, so the preview treats the person like any other file-system
                // item.
                IEFSIABPerson springySpringy = new IEFSIABPerson(currentPerson._parentAddressBookDatabase._backupRootFSI.fsi_AddressBook, currentPerson);

                MainTabControl.SharedInstance.previewControl.PreviewFileSystemItem(springySpringy);
            }
        }

        private void personsDataGrid_PreviewMouseButtonDown(object sender, MouseButtonEventArgs e)
        {
            this.GetFSIAtPoint(personsDataGrid, e.GetPosition(personsDataGrid));

            this.startPoint = e.GetPosition(personsDataGrid);

            IEDragHelper.Handle_PreviewMouseButtomDown(this.personsDataGrid, e);


            // Walks up the visual tree from the clicked element, such as a text block inside a
            // cell, to the row that contains it; reaching the root without a row leaves null.
            DependencyObject dep = (DependencyObject)e.OriginalSource;

            while ((dep != null) && !(dep is DataGridRow))
            {
                dep = VisualTreeHelper.GetParent(dep);
            }

            if (dep is DataGridRow)
            {
                // Marking the press handled on an already selected row stops the DataGrid from
                // collapsing a multi-selection to that row, so a drag started there carries the
                // whole selection.
                if (this.personsDataGrid.SelectedItems.Contains(((DataGridRow)dep).Item))
                {
                    e.Handled = true;
                }
            }
        }

        /// <summary>
        /// Returns an IEFileSystemItem of any type
        /// </summary>
        private IEFileSystemItem GetFSIAtPoint(DataGrid lv, Point p)
        {
            // Stays null if the hit test finds nothing, no row lies above the hit, or the row's
            // data is not an ABPerson; in each of these cases the method returns null.
            ABPerson test = null;

            HitTestResult res = VisualTreeHelper.HitTest(lv, p);
            if (res != null)
            {
                DependencyObject dep = res.VisualHit;
                if (dep != null)
                {
                    // Matches the exact DataGridRow type, unlike GetPersonAtPoint, which also
                    // accepts subclasses through `is`.
                    while ((dep != null) && !(dep.GetType() == typeof(DataGridRow)))
                    {
                        dep = VisualTreeHelper.GetParent(dep);
                    }
                    if (dep != null)
                    {
                        test = ((DataGridRow)dep).DataContext as ABPerson;
                    }
                }
            }

            IEFileSystemItem fsi = null;
            if (test != null)
            {
                fsi = new IEFSIABPerson(test._parentAddressBookDatabase._backupRootFSI.fsi_AddressBook, test);
            }
            
            return fsi;
        }


        /// <summary>
        /// Same hit test and upward walk as GetFSIAtPoint, but returns the row's Item directly
        /// instead of a wrapper.
        /// </summary>
        private ABPerson GetPersonAtPoint(Point p)
        {
            HitTestResult res = VisualTreeHelper.HitTest(this.personsDataGrid, p);
            DependencyObject dep = res != null ? res.VisualHit : null;
            while ((dep != null) && !(dep is DataGridRow))
            {
                dep = VisualTreeHelper.GetParent(dep);
            }
            return dep != null ? ((DataGridRow)dep).Item as ABPerson : null;
        }

        private void personsDataGrid_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // Taken before any selection change; it is used unchanged when the pointer is over
                // a row that is already selected.
                List<IEFileSystemItem> selectedItems = SelectedItems;
                IEFileSystemItem fsi = GetFSIAtPoint(this.personsDataGrid, e.GetPosition(personsDataGrid));

                ABPerson person = GetPersonAtPoint(e.GetPosition(personsDataGrid));
                // A pointer over an unselected row replaces the selection with that row. A pointer
                // over no row gives a null person, which is never contained, so the selection is
                // cleared and the list becomes empty.
                if (!this.personsDataGrid.SelectedItems.Contains(person))
                {
                    this.personsDataGrid.SelectedItem = person;
                    List<IEFileSystemItem> newSelectedItems = SelectedItems;

                    // When not registered, the new list is cut to its first five items: eight
                    // selected people give GetRange(0, 5), while three give all three.
                    if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
                        selectedItems = newSelectedItems.GetRange(0, Math.Min(5, newSelectedItems.Count));
                    else
                        selectedItems = newSelectedItems;
                }

                IEDragHelper.Handle_OnMouseMove(selectedItems, this.personsDataGrid, e);
            }
            base.OnPreviewMouseMove(e);
        }


        /// <summary>
        /// Builds a new list with a new wrapper for each selected person, in the grid's selection
        /// order, on every read. The foreach cast requires every selected item to be an ABPerson.
        /// </summary>
        private List<IEFileSystemItem> SelectedItems
        {
            get
            {
                List<IEFileSystemItem> NowReallySelectedItems = new List<IEFileSystemItem>();

                foreach (ABPerson personItem in this.personsDataGrid.SelectedItems)
                {
                    IEFSIABPerson springySpringy = new IEFSIABPerson(personItem._parentAddressBookDatabase._backupRootFSI.fsi_AddressBook, personItem);
                    NowReallySelectedItems.Add(springySpringy);
                }

                return NowReallySelectedItems;
            }
        }

        #endregion

    }
}
