/*
 * Shows a parsed address book and exports its contacts as vCard files. SetCurrentParentFSI parses
 * the database if it has not been parsed yet and binds its groups to the details control's grid.
 * It then selects the first group and the first person, with persons sorted by the first column.
 * Each export handler first checks registration and asks for a folder. It then calls
 * ExportVCardToDirectory for each person, stops at the first failure and reports the outcome in a
 * dialog. The shared exportDir field carries the chosen folder from the handlers to
 * DisplayExportSuccess for its "Show in Folder" button.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.Address_Book;
using System.Windows.Markup;

using Microsoft.Win32;
using System.IO;
using System.Diagnostics;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEAddressBookControl.xaml
	/// </summary>
	internal partial class IEAddressBookControl : IECenterViewAreaUserControl
	{
		/// <summary>
		/// Folder that the latest export wrote to, including the "Address Book Export" subfolder
		/// where a handler appends it. DisplayExportSuccess reads it, so each handler sets it
		/// before that call.
		/// </summary>
		private string exportDir;
		private IEFSIAddressBookRoot _currentFSI;
		public IEAddressBookControl(IETabItemControl tic)
			: base(tic)
		{
			this.InitializeComponent();
			// Gives the details control a back-reference so it can reach this control.
			IEAddressBookDetailsControl1.ParentAddressBookControl = this;
		}

		#region IECenterViewAreaUserControl Members
		
		public IEFileSystemItem getCurrentFSI()
		{
			return _currentFSI;
		}
		
		/// <summary>
		/// Callers must pass an IEFSIAddressBookRoot, because the as-cast yields null for any other
		/// item and the next line dereferences it.
		/// </summary>
		public override void SetCurrentParentFSI(IEFileSystemItem fsi)
		{
			IEFSIAddressBookRoot ab = fsi as IEFSIAddressBookRoot;
			_currentFSI = ab;
			ab.AddressBookDatabase.ParseIfNeeded();
			IEAddressBookDetailsControl1.groupsDataGrid.ItemsSource = ab.AddressBookDatabase.Groups;
			if (IEAddressBookDetailsControl1.groupsDataGrid.Items.Count > 0)
			{
				IEAddressBookDetailsControl1.groupsDataGrid.SelectedIndex = 0;
			}
			if (IEAddressBookDetailsControl1.personsDataGrid.Items.Count > 0)
			{
				// Sorts persons ascending on the first column's SortMemberPath, and sets the
				// column's SortDirection so the header arrow matches.
				DataGridColumn myColumn = IEAddressBookDetailsControl1.personsDataGrid.Columns.First();
				myColumn.SortDirection = System.ComponentModel.ListSortDirection.Ascending;
				IEAddressBookDetailsControl1.personsDataGrid.Items.SortDescriptions.Add(new System.ComponentModel.SortDescription(myColumn.SortMemberPath, System.ComponentModel.ListSortDirection.Ascending));
				IEAddressBookDetailsControl1.personsDataGrid.SelectedIndex = 0;
			}
		}

		/// <summary>
		/// Returns null in silent mode or when the dialog is cancelled, and each caller treats null
		/// or empty as "do nothing".
		/// </summary>
		private string GetUserSelectedExportDirectory()
		{
			if (App.IsSilentMode) { return null; }
			System.Windows.Forms.FolderBrowserDialog dlgFolderBrowser = new System.Windows.Forms.FolderBrowserDialog();
			dlgFolderBrowser.Description = "Select target folder to export file(s) to.";
			System.Windows.Forms.DialogResult result = dlgFolderBrowser.ShowDialog();
			if (result == System.Windows.Forms.DialogResult.OK)
			{
				return dlgFolderBrowser.SelectedPath;
			}
			else { return null; }
		}
		
		private void btn_ExportAll_Click(object sender, RoutedEventArgs e)
		{
			if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
			{
				IERegisterWindowDialog dlgRegisterWindow = new IERegisterWindowDialog();
				dlgRegisterWindow.ShowModal();
				return;
			}
			
			// Exports every person in the database, whatever group or filter the grids currently
			// show.
			if (_currentFSI != null && _currentFSI.AddressBookDatabase.Persons != null)
			{
				exportDir = GetUserSelectedExportDirectory();
				if (!string.IsNullOrEmpty(exportDir))
				{
					// Files go into an "Address Book Export" subfolder of the chosen folder.
					// CreateDirectory does nothing if the folder already exists.
					exportDir = Path.Combine(exportDir, "Address Book Export");
					Directory.CreateDirectory(exportDir);

					bool success;
					// On the first person whose export returns false, the loop shows the error and
					// returns, so vCards already written stay on disk and no success count is
					// shown.
					foreach(ABPerson person in _currentFSI.AddressBookDatabase.Persons)
					{
						success = person.ExportVCardToDirectory(exportDir);
						if (success == false)
						{
							DisplayExportFailure();
							return;
						}
					}
					DisplayExportSuccess(_currentFSI.AddressBookDatabase.Persons.Count);
				}
			}
		}
		
		private void btn_ExportSelectedContacts_Click(object sender, RoutedEventArgs e)
		{
			if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
			{
				IERegisterWindowDialog dlgRegisterWindow = new IERegisterWindowDialog();
				dlgRegisterWindow.ShowModal();
				return;
			}
			
			if (IEAddressBookDetailsControl1.personsDataGrid.SelectedItems.Count > 0)
			{
				exportDir = GetUserSelectedExportDirectory();
				if (!string.IsNullOrEmpty(exportDir))
				{
					// Selected contacts are written straight into the chosen folder, with no
					// "Address Book Export" subfolder.
					Directory.CreateDirectory(exportDir);
					bool success;
					foreach (ABPerson person in IEAddressBookDetailsControl1.personsDataGrid.SelectedItems)
					{
						success = person.ExportVCardToDirectory(exportDir);
						if (success == false)
						{
							DisplayExportFailure();
							return;
						}
					}
					DisplayExportSuccess(IEAddressBookDetailsControl1.personsDataGrid.SelectedItems.Count);
				}
			}
		}
		
		private void btn_ExportSelectedGroup_Click(object sender, RoutedEventArgs e)
		{
			if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
			{
				IERegisterWindowDialog dlgRegisterWindow = new IERegisterWindowDialog();
				dlgRegisterWindow.ShowModal();
				return;
			}
			
			// Exports the rows the persons grid currently holds, which reflect the bound group and
			// any filter applied by FilterTextChanged.
			if (IEAddressBookDetailsControl1.personsDataGrid.Items.Count > 0)
			{
				exportDir = GetUserSelectedExportDirectory();
				if (!string.IsNullOrEmpty(exportDir))
				{
					exportDir = Path.Combine(exportDir, "Address Book Export");
					Directory.CreateDirectory(exportDir);
					bool success;
					foreach (ABPerson person in IEAddressBookDetailsControl1.personsDataGrid.Items)
					{
						success = person.ExportVCardToDirectory(exportDir);
						if (success == false)
						{
							DisplayExportFailure();
							return;
						}
					}
					DisplayExportSuccess(IEAddressBookDetailsControl1.personsDataGrid.Items.Count);
				}
			}
		}
		
		/// <summary>
		/// Matching is case-insensitive because both sides are upper-cased, so "ann" matches a
		/// first name "Joanna". It selects the first group and filters that group's members on
		/// first, middle and last name and organization. The grid is bound to the lazy LINQ query,
		/// which is evaluated when the grid enumerates it. _currentFSI must already be set by
		/// SetCurrentParentFSI.
		/// </summary>
		public override void FilterTextChanged(string filterTxt)
		{
			if (_currentFSI.AddressBookDatabase.Groups.Count > 0)
			{
				IEAddressBookDetailsControl1.groupsDataGrid.SelectedIndex = 0;
			}
			filterTxt = filterTxt.ToUpper();
			var filteredPersons = _currentFSI.AddressBookDatabase.Groups[0].members
				.Where(x => x.FirstName.ToUpper().Contains(filterTxt) || x.MiddleName.ToUpper().Contains(filterTxt) || x.LastName.ToUpper().Contains(filterTxt) || x.Organization.ToUpper().Contains(filterTxt));
			IEAddressBookDetailsControl1.personsDataGrid.ItemsSource = filteredPersons;
		}

		private void DisplayExportSuccess(int numExportedFiles)
		{
			MPMessageBox dlg = new MPMessageBox();
			dlg.Owner = App.Current.MainWindow;
			dlg.Title = "iExplorer - Export Call History";
			dlg.MessageHeaderText = "iExplorer successfully finished exporting the following:";
			dlg.MessageBodyText = numExportedFiles + " contact(s)";
			dlg.LeftButtonText = "Show in Folder";
			dlg.RightButtonText = "OK";
			dlg.RightButtonFocus();
			dlg.DontShowText = null;
			dlg.Display();
			// The left button opens Windows Explorer with exportDir selected.
			if (dlg.Result == MPMessageBox.MB_Buttons.Left)
			{
				Process.Start("explorer.exe", "/select, " + exportDir);
			}
		}

		private void DisplayExportFailure()
		{
			MPMessageBox dlg = new MPMessageBox();
			dlg.Owner = App.Current.MainWindow;
			dlg.Title = "iExplorer - Export Call History";
			dlg.MessageHeaderText = "An error occured while trying to export the contacts.";
			dlg.LeftButtonVisibility = false;
			dlg.RightButtonText = "OK";
			dlg.RightButtonFocus();
			dlg.DontShowText = null;
			dlg.Display();
		}
		
		/// <summary>
		/// This view never asks the host for a progress overlay.
		/// </summary>
		public override bool NeedsProgressOverlay
		{
			get { return false; }
		}
		public override string ProgressOverlayText
		{
			get { return "Performing backup, please wait"; }
		}
		
		#endregion
	}
}
