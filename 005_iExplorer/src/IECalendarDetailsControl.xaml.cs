/*
 * Shows calendar groups, a month calendar and an event grid, so events can be browsed either by
 * group or by day. Choosing a group clears the calendar date and lists the group's children.
 * Choosing a date clears the group selection and lists every event in the parent control's
 * calendar database that has an occurrence on that day. The constructor stores the eight XAML
 * columns with matching header names, so column menu items can remove and re-add them.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Navigation;
using System.Data.SQLite;
using iExplorer.Database_Parsing.Backups.Calendar;
using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IECalendarDetailsControl.xaml
	/// </summary>
	internal partial class IECalendarDetailsControl : IECenterViewAreaUserControl
	{
        public List<IECalendarEventItem> _currentEventItems = new List<IECalendarEventItem>();

        private IECalendarGroup _currentGroup = null;

        public IECalendarControl ParentCalendarControl { get; set; }

        string[] calendarColumnHeaders;
        DataGridColumn[] calendarColumns;

		public IECalendarDetailsControl()
		{
			this.InitializeComponent();

            // Must match the column menu items' Header text exactly and line up index-for-index
            // with calendarColumns.
            calendarColumnHeaders = new string[] { "Start", "End", "Duration", "Repeats", "Summary", "Location", "Description", "URL" };

            // Captured after InitializeComponent because the columns come from XAML; keeping the
            // references lets removed columns be added back. The grid needs at least eight columns
            // here or the indexer throws.
            calendarColumns = new DataGridColumn[] 
                { 
                    calendarEventsDataGrid.Columns[0],
                    calendarEventsDataGrid.Columns[1],
                    calendarEventsDataGrid.Columns[2],
                    calendarEventsDataGrid.Columns[3],
                    calendarEventsDataGrid.Columns[4],
                    calendarEventsDataGrid.Columns[5],
                    calendarEventsDataGrid.Columns[6],
                    calendarEventsDataGrid.Columns[7]
                };
		}

        private void calendarGroupsDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (calendarGroupsDataGrid.SelectedItems.Count > 0 && calendarGroupsDataGrid.SelectedItems[0] != null)
            {
                try
                {
                    // Any exception in this block, such as a selected item that is not an
                    // IECalendarGroup, is swallowed and the remaining steps are skipped.
                    _currentGroup = (IECalendarGroup)calendarGroupsDataGrid.SelectedItems[0];
                    // If a date was selected, clearing it runs calendar_SelectedDatesChanged,
                    // which replaces the event grid's source. The group's children are therefore
                    // assigned after this step so they are what the grid ends up showing.
                    calendar.SelectedDate = null;
                    calendarEventsDataGrid.ItemsSource = _currentGroup._children;
                    calendarEventsDataGrid.UnselectAll();
                }
                catch { }
            }
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            try
            {
                // Opens the link through the shell; if that throws, a message box with only an OK
                // button shows the address instead.
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(e.Uri.ToString()));
                e.Handled = true;
            }
            catch
            {
                MPMessageBox newMessage = new MPMessageBox();
                newMessage.Owner = Application.Current.MainWindow;
                newMessage.Title = "iExplorer - Navigate to Webpage";
                newMessage.MessageHeaderText = "An error occurred while navigating to the following webpage:";
                newMessage.MessageBodyText = e.Uri.ToString();
                newMessage.LeftButtonVisibility = false;
                newMessage.RightButtonText = "OK";
                newMessage.RightButtonFocus();
                newMessage.DontShowText = null;
                newMessage.Display();
            }
        }

        /// <summary>
        /// The position of the clicked item's header in calendarColumnHeaders picks the column.
        /// Checked re-adds it, which appends it at the right end rather than its original place;
        /// unchecked removes it. A header with no match changes nothing.
        /// </summary>
        private void ToggleCalendarDataGridColumn(Object sender, RoutedEventArgs e)
        {
            int index = 0;
            MenuItem mi = sender as MenuItem;
            foreach (string str in calendarColumnHeaders)
            {
                if (mi.Header.ToString() == str)
                {
                    if (mi.IsChecked) { calendarEventsDataGrid.Columns.Add(calendarColumns[index]); }
                    else { calendarEventsDataGrid.Columns.Remove(calendarColumns[index]); }
                    return;
                }
                index++;
            }
            return;
        }

        private void calendar_SelectedDatesChanged(object sender, SelectionChangedEventArgs e)
        {
            List<IECalendarEventItem> tempItemList = new List<IECalendarEventItem>();

            // Clearing the group selection first keeps the grid from implying that the day's
            // events belong to one group.
            calendarGroupsDataGrid.SelectedIndex = -1;
            calendarEventsDataGrid.ItemsSource = null;
            // With no parsed items, the grid gets an empty list.
            if (ParentCalendarControl.calFSI.CalendarDatabase.CalendarItems != null)
            {
                foreach (IECalendarEventItem evnt in ParentCalendarControl.calFSI.CalendarDatabase.CalendarItems)
                {
                    foreach (DateTime d in evnt.frequencyDates)
                    {
                        // Comparing only the date part lets an occurrence at 14:30 match the
                        // selected day, since SelectedDate carries no time.
                        DateTime checkDate = d.Date;
                        if (calendar.SelectedDate != null && checkDate == calendar.SelectedDate.GetValueOrDefault())
                            tempItemList.Add(evnt);
                    }
                }
            }
            calendarEventsDataGrid.ItemsSource = tempItemList;
        }

    }
}
