/*
 * Shows Safari bookmarks and history in a tree, and lists the selected node's entries in a grid.
 * Each tree selection picks the grid's items source and then reapplies the parent control's search
 * filter. Web links open through the system, and an error box is shown if that fails. Menu items
 * toggle grid columns by matching their header against a fixed list of names whose positions line
 * up with the stored column objects.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Navigation;
using System.Diagnostics;

using iExplorer.Database_Parsing.Backups.Safari;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IESafariDetailsControl.xaml
	/// </summary>
	internal partial class IESafariDetailsControl : IECenterViewAreaUserControl
	{
		public IESafariControl ParentSafariControl { get; set; }
		private string[] safariColumnHeaders;
		private DataGridColumn[] safariColumns;
		public IESafariBookmarkObject thisBookmark;

		public IESafariDetailsControl()
		{
			InitializeComponent();

			// The headers are index-aligned with safariColumns, so entry 0 ("Page Title") pairs
			// with the grid's first column, and so on.
			safariColumnHeaders = new string[] { "Page Title" , "URL" , "Visits" , "Last Visited" };
			// Keeps references to the grid's four columns from the layout, so that a column
			// removed by a menu toggle can be added back later.
			safariColumns = new DataGridColumn[4] {  bookmarksChildrenDataGrid.Columns[0],  bookmarksChildrenDataGrid.Columns[1], 
													bookmarksChildrenDataGrid.Columns[2],  bookmarksChildrenDataGrid.Columns[3] };
		}
#region Safari Bookmarks


		private void bookmarksTreeView_SelectionChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
		{
			if (bookmarksTreeView.HasItems == false)
				return;

			if (bookmarksTreeView.SelectedItem == null)
				return;

			thisBookmark = (IESafariBookmarkObject)bookmarksTreeView.SelectedItem;

			// history is grouped, so show the items of all its groups
			if (thisBookmark._name == "History")
			{
				List<IESafariBookmarkObject> childrenList = new List<IESafariBookmarkObject>();
				
				foreach (IESafariBookmarkObject thisParentNode in thisBookmark.Children)
				{
					foreach (IESafariBookmarkObject thisNoteItem in thisParentNode.Children)
					{
						childrenList.Add(thisNoteItem);
					}
				}
				bookmarksChildrenDataGrid.ItemsSource = childrenList;
			}
			else if (thisBookmark.Children == null || thisBookmark.Children.Count == 0)
			{	// a single item without children is shown on its own
				// A leaf is wrapped in a one-item list so that the grid shows that bookmark itself
				// as a row.
				List<IESafariBookmarkObject> child0List = new List<IESafariBookmarkObject>();
				child0List.Add(thisBookmark);
				bookmarksChildrenDataGrid.ItemsSource = child0List;
			}
			else if (thisBookmark.Children != null)
				bookmarksChildrenDataGrid.ItemsSource = thisBookmark.Children;
			else
				bookmarksChildrenDataGrid.ItemsSource = null;

			// The grid's items were just replaced, so the current search text is applied again to
			// the new list.
			ParentSafariControl.FilterTextChanged(this.ParentSafariControl.ParentTabItemControl.tb_Search.Text);
		}

		private void Hyperlink_RequestNavigate(object sender , RequestNavigateEventArgs e)
		{
			try
			{
				// The URL string goes straight to Process.Start, and the hyperlink's own
				// navigation is suppressed only when that call succeeds.
				Process.Start(new ProcessStartInfo(e.Uri.ToString()));
				e.Handled = true;
			}
			catch
			{
				// Any failure shows a single-button OK dialog that includes the URL.
				MPMessageBox errorMessageBox = new MPMessageBox();
				errorMessageBox.Owner = Application.Current.MainWindow;
				errorMessageBox.Title = "iExplorer - Navigate to Webpage";
				errorMessageBox.MessageHeaderText = "An error occurred while navigating to the following webpage:";
				errorMessageBox.MessageBodyText = e.Uri.ToString();
				errorMessageBox.LeftButtonVisibility = false;
				errorMessageBox.RightButtonText = "OK";
				errorMessageBox.RightButtonFocus();
				errorMessageBox.DontShowText = null;
				errorMessageBox.Display();
			}
		}

		/// <summary>
		/// The clicked menu header is compared against each name while counter tracks its position,
		/// so "Visits" selects safariColumns[2]; a column that is added back goes to the end of the
		/// grid.
		/// </summary>
		private void ToggleSafariDataGridColumn(object sender , RoutedEventArgs e)
		{
			int counter = 0;
			MenuItem thisMenu = sender as MenuItem;
			foreach (string colHeader in safariColumnHeaders)
			{
				if (thisMenu.Header.ToString() == colHeader)
				{
					if (thisMenu.IsChecked == true)
						bookmarksChildrenDataGrid.Columns.Add(safariColumns[counter]);
					else
						bookmarksChildrenDataGrid.Columns.Remove(safariColumns[counter]);
					break;
				}
				counter++;
			}
		}



#endregion
	}
}
