/*
 * Shows call history groups and calls in two grids. SetCurrentParentFSI parses the root item's
 * database if needed and fills both grids, with the call grid starting on every call. Choosing a
 * group narrows the call grid to that group's children and reruns the parent control's search
 * filter with the current search text. Column visibility toggles match menu headers against the
 * four stored columns.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Data.SQLite;
using iExplorer.Database_Parsing.Backups.Call_History;
using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IECallHistoryDetailsControl.xaml
	/// </summary>
	internal partial class IECallHistoryDetailsControl : IECenterViewAreaUserControl
	{
        public IECallHistoryGroup _currentGroup = null;

        public IECallHistoryControl ParentCallHistoryControl { get; set; }

        string[] callHistoryColumnHeaders;
        DataGridColumn[] callHistoryColumns;

		public IECallHistoryDetailsControl()
		{
			this.InitializeComponent();

            // Order and spelling must match the column menu headers and callHistoryColumns.
            callHistoryColumnHeaders = new string[] { "Call Type", "Contact", "Date", "Duration" };

            callHistoryColumns = new DataGridColumn[] 
                { 
                    callHistoryItemsDataGrid.Columns[0],
                    callHistoryItemsDataGrid.Columns[1],
                    callHistoryItemsDataGrid.Columns[2],
                    callHistoryItemsDataGrid.Columns[3]
                };

		}

        public override void SetCurrentParentFSI (IEFileSystemItem fsi)
        {
            // The cast throws if an item other than a call history root is passed.
            IEFSICallHistoryRoot fsiCallHist = (IEFSICallHistoryRoot)fsi;

            // Parsing must come first, so that the group and item collections are filled before
            // they are bound.
            fsiCallHist.CallHistoryDatabase.ParseIfNeeded();
            callHistoryGroupsDataGrid.ItemsSource = fsiCallHist.CallHistoryDatabase.CallHistoryGroups;
            callHistoryItemsDataGrid.ItemsSource = fsiCallHist.CallHistoryDatabase.CallHistoryItems;
        }

        private void callHistoryGroupsDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.callHistoryGroupsDataGrid.SelectedItem != null)
            {
                // The cast and the filter call, which also needs ParentCallHistoryControl and its
                // tab item to be set, are guarded; any exception is swallowed.
                try
                {
                    _currentGroup = (IECallHistoryGroup)callHistoryGroupsDataGrid.SelectedItem;
                    callHistoryItemsDataGrid.ItemsSource = _currentGroup._children;
                    
                    //If the search box actually contains something, do another "filter pass"
                    this.ParentCallHistoryControl.FilterTextChanged(this.ParentCallHistoryControl.ParentTabItemControl.tb_Search.Text);
                }
                catch { }
            }
        }

        /// <summary>
        /// Works like the calendar column toggle: the matched header's index picks the column, and
        /// a re-added column appears at the right end.
        /// </summary>
        private void ToggleCallHistoryDataGridColumn(Object sender, RoutedEventArgs e)
        {
            int index = 0;
            MenuItem mi = sender as MenuItem;
            foreach (string str in callHistoryColumnHeaders)
            {
                if (mi.Header.ToString() == str)
                {
                    if (mi.IsChecked) { callHistoryItemsDataGrid.Columns.Add(callHistoryColumns[index]); }
                    else { callHistoryItemsDataGrid.Columns.Remove(callHistoryColumns[index]); }
                    return;
                }
                index++;
            }
            return;
        }

	}
}
