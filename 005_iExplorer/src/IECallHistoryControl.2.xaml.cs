/*
 * Shows a parsed call-history database in two data grids hosted by a details control, filters the
 * current group's calls as the user types, and exports calls to a CSV or fixed-width text file.
 * SetCurrentParentFSI has to run first: it stores the root item, parses its database if needed and
 * binds the groups grid. The filter and export paths then work on the items grid and the details
 * control's current group. The four menu handlers all funnel into ExportCallHistoryFile, which
 * gathers rows into exportItems, asks for a destination, writes a temporary file and copies it
 * into place, then reports through one of two message boxes.
 */
using iExplorer.Utilities;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Controls.Primitives;
using System.Collections;
using System.Linq;
using iExplorer.Database_Parsing.Backups.Call_History;
using System.IO;
using System.Collections.Generic;
using System.Diagnostics;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IECallHistoryControl.xaml
	/// </summary>
	internal partial class IECallHistoryControl : IECenterViewAreaUserControl
	{
		#region - Private Vars -

		private IEFileSystemItem _currentFSI = null;
		/// <summary>
		/// Root item stored by SetCurrentParentFSI; FilterTextChanged reads its database, so it has
		/// to be set before a filter runs against a current group.
		/// </summary>
		public IEFSICallHistoryRoot chrFSI;
		/// <summary>
		/// Rows of the most recent export; it is cleared at the start of each export and left
		/// filled afterwards, including when the save dialog is cancelled.
		/// </summary>
		public List<IECallHistoryItem> exportItems;

		#endregion

		#region - Constructor -

		public IECallHistoryControl(IETabItemControl tic) : base(tic)
		{
			this.InitializeComponent();
			this.IECallHistoryDetailsControl1.ParentCallHistoryControl = this;

			this.exportItems = new List<IECallHistoryItem>();
		}

		#endregion

		#region - Publics -

		public IEFileSystemItem getCurrentFSI()
		{
			return this._currentFSI;
		}

		public override void SetCurrentParentFSI( IEFileSystemItem fsi )
		{
			// The cast expects the tab to hold a call-history root; ParseIfNeeded runs before
			// binding so the groups grid receives the parsed CallHistoryGroups.
			this.chrFSI = (IEFSICallHistoryRoot)fsi;
			this.chrFSI.CallHistoryDatabase.ParseIfNeeded();
			this.IECallHistoryDetailsControl1.callHistoryGroupsDataGrid.ItemsSource = this.chrFSI.CallHistoryDatabase.CallHistoryGroups;

			// Selects the first group only when the grid has rows; on an empty database nothing is
			// selected.
			if ( this.IECallHistoryDetailsControl1.callHistoryGroupsDataGrid.Items.Count > 0 ) {
				this.IECallHistoryDetailsControl1.callHistoryGroupsDataGrid.SelectedIndex = 0;
			}
		}

		#endregion

		#region - Event Handlers -

		private void mi_ExportSelectedToCSV_Click( object sender, RoutedEventArgs e )
		{	
			// Selected exports do nothing when no rows are selected, so no save dialog appears.
			if ( this.IECallHistoryDetailsControl1.callHistoryItemsDataGrid.SelectedItems.Count > 0 ) {
				ExportCallHistoryFile( MPUtilities.ExportFileContents.Selected, MPUtilities.ExportFileType.CSV );
			}
		}

		private void mi_ExportSelectedToTXT_Click( object sender, RoutedEventArgs e )
		{
			if ( this.IECallHistoryDetailsControl1.callHistoryItemsDataGrid.SelectedItems.Count > 0 ) {
				ExportCallHistoryFile( MPUtilities.ExportFileContents.Selected, MPUtilities.ExportFileType.TXT );
			}
		}

		private void mi_ExportAllToCSV_Click( object sender, RoutedEventArgs e )
		{
			// All exports run even on an empty grid, which produces a file holding only the header
			// line.
			ExportCallHistoryFile( MPUtilities.ExportFileContents.All, MPUtilities.ExportFileType.CSV );
		}

		private void mi_ExportAllToTXT_Click( object sender, RoutedEventArgs e )
		{
			ExportCallHistoryFile( MPUtilities.ExportFileContents.All, MPUtilities.ExportFileType.TXT );
		}

		#endregion

		#region - Private Support -

		private void ExportCallHistoryFile( MPUtilities.ExportFileContents fileContents, MPUtilities.ExportFileType fileType )
		{
			// Export is refused unless the status is IsRegistered; the dialog is shown modally and
			// nothing is gathered or written.
			if ( IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered ) {
				IERegisterWindowDialog rwd = new IERegisterWindowDialog();
				rwd.ShowModal();
				return;
			}

			Selmelin.MPStatusManager.MPStatusItem currentExportingSMSIndicator = null;
			string lineString = null;
			string tempFilePath = null;
			string filePath = null;

			this.exportItems.Clear();

			switch ( fileContents ) {
				case MPUtilities.ExportFileContents.Selected:
					if ( this.IECallHistoryDetailsControl1.callHistoryItemsDataGrid.SelectedItems.Count > 0 ) {
						IList items = this.IECallHistoryDetailsControl1.callHistoryItemsDataGrid.SelectedItems;
						IEnumerable<IECallHistoryItem> collToExp = items.Cast<IECallHistoryItem>();
						this.exportItems.AddRange( collToExp );
					}
					break;

				case MPUtilities.ExportFileContents.All:
					// Items reflects the grid's current ItemsSource, which FilterTextChanged
					// replaces with the filtered sequence, so All means every row currently shown
					// rather than every call in the group.
					foreach ( IECallHistoryItem call in this.IECallHistoryDetailsControl1.callHistoryItemsDataGrid.Items ) {
						this.exportItems.Add( call );
					}
					break;
			}

			Microsoft.Win32.SaveFileDialog saveFileDialog = new Microsoft.Win32.SaveFileDialog();
			switch ( fileType ) {
				case MPUtilities.ExportFileType.CSV:
					saveFileDialog.Filter = "CSV Files|*.csv";
					break;

				case MPUtilities.ExportFileType.TXT:
					saveFileDialog.Filter = "Text Files|*.txt";
					break;
			}

			saveFileDialog.FileName = "iExplorer - Exported Call History";
			saveFileDialog.Title = "Save As";
			bool? userChoices = saveFileDialog.ShowDialog();
			// ShowDialog returns a nullable bool and only an explicit true proceeds, so cancelling
			// or closing the dialog writes nothing.
			if ( userChoices == true ) {
				filePath = saveFileDialog.FileName;
				// The existing file is deleted because File.Copy below is called without overwrite
				// and would throw if the destination already existed.
				if ( File.Exists( filePath ) ) {
					File.Delete( filePath );
				}

				// This indeterminate status item is removed on both the success and the failure
				// path below.
				currentExportingSMSIndicator = Selmelin.MPStatusManager.CreateIndefiniteItem( "iExplorer - Exporting Call History" );

				switch ( fileType ) {
					case MPUtilities.ExportFileType.CSV:

						try {
							// Rows are appended to a temporary file and copied to the chosen path
							// only after every row is written, so a failure part-way leaves
							// nothing at the destination.
							tempFilePath = MPUtilities.ReturnTempFilePath( ".csv" );
							// The array first holds the header and is then reused as the buffer
							// for every row; the header line has already been written by then.
							string[] lineStringArray = new string[ 5 ] {
								"Contact",
								"Number",
								"When",
								"Duration",
								"Type"
							};

							lineString = IEBackupUtilities.SanitaryCSVLine( lineStringArray ) + "\n";
							// Each AppendAllText call opens, appends and closes the file using
							// UTF-16 UnicodeEncoding, and the header and every row use that same
							// encoding.
							File.AppendAllText( tempFilePath, lineString, new System.Text.UnicodeEncoding() );

							foreach ( IECallHistoryItem item in this.exportItems ) {
								lineStringArray[ 0 ] = item.CHContact;
								lineStringArray[ 1 ] = item._contactAddress;
								// Dates are converted to local time and formatted with the default
								// DateTime format, the same string that the filter and the TXT
								// export use.
								lineStringArray[ 2 ] = item.CHDate.ToLocalTime().ToString();
								lineStringArray[ 3 ] = item.DurationString;
								lineStringArray[ 4 ] = item.CHTypeDescription;

								lineString = IEBackupUtilities.SanitaryCSVLine( lineStringArray ) + "\n";
								File.AppendAllText( tempFilePath, lineString, new System.Text.UnicodeEncoding() );
							}

							File.Copy( tempFilePath, filePath );
							Selmelin.MPStatusManager.RemoveItem( currentExportingSMSIndicator );
							currentExportingSMSIndicator = null;
							DisplayExportSuccess( MPUtilities.GetFileNameFromFullPath( filePath ), filePath );
						} catch {
							Selmelin.MPStatusManager.RemoveItem( currentExportingSMSIndicator );
							currentExportingSMSIndicator = null;
							DisplayExportFailure( MPUtilities.GetFileNameFromFullPath( filePath ) );
						}
						break;

					case MPUtilities.ExportFileType.TXT:

						try {
							// Column widths start at the header lengths (7, 6, 4, 8 and 9) and
							// grow to the longest value in each column; null or empty values never
							// change them.
							int contactColWidth = "Contact".Length;
							int numberColWidth = "Number".Length;
							int datecolWidth = "Date".Length;
							int durationColWidth = "Duration".Length;
							int callTypeColWidth = "Call Type".Length;

							foreach ( IECallHistoryItem item in this.exportItems ) {
								if ( !string.IsNullOrEmpty( item.CHContact ) && item.CHContact.Length > contactColWidth ) {
									contactColWidth = item.CHContact.Length;
								}
								string numberField = item._contactAddress;
								if ( !string.IsNullOrEmpty( numberField ) && numberField.Length > numberColWidth ) {
									numberColWidth = numberField.Length;
								}
								DateTime dateTimeField = item.CHDate;
								string dateField = dateTimeField.ToLocalTime().ToString();
								if ( !string.IsNullOrEmpty( dateField ) && dateField.Length > datecolWidth ) {
									datecolWidth = dateField.Length;
								}
								if ( !string.IsNullOrEmpty( item.DurationString ) && item.DurationString.Length > durationColWidth ) {
									durationColWidth = item.DurationString.Length;
								}
								if ( !string.IsNullOrEmpty( item.CHTypeDescription ) && item.CHTypeDescription.Length > callTypeColWidth ) {
									callTypeColWidth = item.CHTypeDescription.Length;
								}
							}
							// Adds a two-space gap per column. Example: if the longest contact is
							// 12 characters, the width becomes 14, so "Contact" is padded with 7
							// spaces and the 12-character name with 2.
							contactColWidth += 2;
							numberColWidth += 2;
							datecolWidth += 2;
							durationColWidth += 2;
							callTypeColWidth += 2;
							tempFilePath = MPUtilities.ReturnTempFilePath( ".txt" );

							lineString = "";
							// The text header says Date and Call Type where the CSV header says
							// When and Type.
							lineString += "Contact".PadRight( contactColWidth );
							lineString += "Number".PadRight( numberColWidth );
							lineString += "Date".PadRight( datecolWidth );
							lineString += "Duration".PadRight( durationColWidth );
							lineString += "Call Type".PadRight( callTypeColWidth );
							lineString += Environment.NewLine;
							File.AppendAllText( tempFilePath, lineString, new System.Text.UnicodeEncoding() );

							// Every value is padded to its column width; because the widths are
							// the maxima, no value is longer than its column, so the columns line
							// up, and an empty value becomes a run of spaces of that width.
							foreach ( IECallHistoryItem item in this.exportItems ) {
								lineString = "";
								if ( !string.IsNullOrEmpty( item.CHContact ) ) {
									lineString += item.CHContact.PadRight( contactColWidth );
								} else {
									lineString += "".PadRight( contactColWidth );
								}

								if ( !string.IsNullOrEmpty( item._contactAddress ) ) {
									lineString += item._contactAddress.PadRight( numberColWidth );
								} else {
									lineString += "".PadRight( numberColWidth );
								}

								DateTime dateTimeField = item.CHDate;
								if ( !string.IsNullOrEmpty( dateTimeField.ToLocalTime().ToString() ) ) {
									lineString += item.CHDate.ToLocalTime().ToString().PadRight( datecolWidth );
								} else {
									lineString += "".PadRight( datecolWidth );
								}
								
								if ( !string.IsNullOrEmpty( item.DurationString ) ) {
									lineString += item.DurationString.PadRight( durationColWidth );
								} else {
									lineString += "".PadRight( durationColWidth );
								}

								if ( !string.IsNullOrEmpty( item.CHTypeDescription ) ) {
									lineString += item.CHTypeDescription.PadRight( callTypeColWidth );
								} else {
									lineString += "".PadRight( callTypeColWidth );
								}

								lineString += Environment.NewLine;
								File.AppendAllText( tempFilePath, lineString, new System.Text.UnicodeEncoding() );
							}

							File.Copy( tempFilePath, filePath );
							Selmelin.MPStatusManager.RemoveItem( currentExportingSMSIndicator );
							currentExportingSMSIndicator = null;
							DisplayExportSuccess( MPUtilities.GetFileNameFromFullPath( filePath ), filePath );
						} catch {
							Selmelin.MPStatusManager.RemoveItem( currentExportingSMSIndicator );
							currentExportingSMSIndicator = null;
							DisplayExportFailure( MPUtilities.GetFileNameFromFullPath( filePath ) );
						}
						break;
				}
			}

		}

		/// <summary>
		/// Shows a two-button result box; when its Result is Button1, explorer.exe is launched with
		/// /select and the quoted path, which opens the containing folder with the file
		/// highlighted.
		/// </summary>
		private void DisplayExportSuccess( string successString, string filePath )
		{
			MPMessageBox successMsg = new MPMessageBox();
			successMsg.Owner = Application.Current.MainWindow;
			successMsg.Title = "iExplorer - Export Call History";
			successMsg.MessageHeaderText = "iExplorer successfully finished exporting the following files:";
			successMsg.MessageBodyText = successString;
			successMsg.LeftButtonText = "Show in Folder";
			successMsg.RightButtonText = "OK";
			successMsg.RightButtonFocus();
			successMsg.DontShowText = null;
			successMsg.Display();

			if ( successMsg.Result == MPMessageBoxResult.Button1 ) {
				Process.Start( "explorer.exe", "/select, \"" + filePath + "\"" );
			}
		}

		/// <summary>
		/// Failure box with only the OK button shown, since LeftButtonVisibility is set to false.
		/// </summary>
		private void DisplayExportFailure( string failString )
		{
			MPMessageBox failureMsg = new MPMessageBox();
			failureMsg.Owner = Application.Current.MainWindow;
			failureMsg.Title = "iExplorer - Export Call History";
			failureMsg.MessageHeaderText = "An error occured while trying to export the following file:";
			failureMsg.MessageBodyText = failString;
			failureMsg.LeftButtonVisibility = false;
			failureMsg.RightButtonText = "OK";
			failureMsg.RightButtonFocus();
			failureMsg.DontShowText = null;
			failureMsg.Display();
		}

		#endregion

		#region - Overrides -

		/// <summary>
		/// Filters the current group's calls case-insensitively by uppercasing both sides and
		/// matching the filter as a substring of the type description, contact, local date string
		/// or duration; the number is not searched. An empty filter matches every call because
		/// Contains of an empty string is true. Where is deferred, so the grid runs the predicate
		/// when it enumerates the new ItemsSource. Nothing happens while no group is current.
		/// </summary>
		public override void FilterTextChanged( string filterTxt )
		{
			if ( this.IECallHistoryDetailsControl1._currentGroup != null ) {
				if ( this.chrFSI.CallHistoryDatabase.CallHistoryItems.Count > 0 ) {
					this.IECallHistoryDetailsControl1.callHistoryItemsDataGrid.SelectedIndex = 0;
				}

				filterTxt = filterTxt.ToUpper();
				IEnumerable<IECallHistoryItem> collToFilter = this.IECallHistoryDetailsControl1._currentGroup._children;
				IEnumerable<IECallHistoryItem> collWithFilter = collToFilter.Where( x => ( x.CHTypeDescription != null && x.CHTypeDescription.ToUpper().Contains( filterTxt ) ) ||
																						 ( x.CHContact != null && x.CHContact.ToUpper().Contains( filterTxt ) ) ||
																						 x.CHDate.ToLocalTime().ToString().ToUpper().Contains( filterTxt ) ||
																						 ( x.DurationString != null && x.DurationString.ToUpper().Contains( filterTxt ) ) );

				this.IECallHistoryDetailsControl1.callHistoryItemsDataGrid.ItemsSource = collWithFilter;
			}
		}

		/// <summary>
		/// Returns false, so this view asks for no progress overlay.
		/// </summary>
		public override bool NeedsProgressOverlay {
			get
			{
				return false;
			}
		}

		public override string ProgressOverlayText
		{
			get
			{
				return "Performing backup, please wait";
			}
		}

		#endregion

	} // End Class
} // End Namespace
