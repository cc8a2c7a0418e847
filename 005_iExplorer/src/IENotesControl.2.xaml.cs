/*
 * Shows a backup's parsed notes in a data grid with the selected note's body in a rich text box,
 * highlights filter matches in that body, and exports notes as plain text files.
 * SetCurrentParentFSI has to run first, since the export handlers read the stored notes root or
 * the details control's current note. Export All writes one file per note into a chosen folder and
 * stamps it with the note's dates; Export Note saves the current note through a save dialog. Both
 * strip HTML through the details control, track progress with an indeterminate status item and
 * report through the same success and failure boxes.
 */
using iExplorer.Utilities;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.ComponentModel;
using System.Linq;
using iExplorer.Database_Parsing.Backups.Notes;
using System.Diagnostics;
using System.Windows.Forms;
using System.IO;
using System.Text;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IENotesControl.xaml
	/// </summary>
	internal partial class IENotesControl : IECenterViewAreaUserControl
	{
		#region - Private Vars -

		private IEFileSystemItem _currentFSI = null;
		private IEFSINotesRoot notesFSI = null;

		#endregion

		#region - Constructor -

		public IENotesControl( IETabItemControl tic ) : base( tic )
		{
			this.InitializeComponent();
			this.IENotesDetailsControl1.ParentNotesControl = this;
		}

		#endregion

		#region - Publics -

		public IEFileSystemItem getCurrentFSI()
		{
			return this._currentFSI;
		}

		public override void SetCurrentParentFSI( IEFileSystemItem fsi )
		{
			// The cast expects a notes root; parsing happens before binding so the grid shows the
			// parsed Notes.
			this.notesFSI = (IEFSINotesRoot)fsi;
			this.notesFSI.NotesDatabase.ParseIfNeeded();
			this.IENotesDetailsControl1.notesDataGrid.ItemsSource = this.notesFSI.NotesDatabase.Notes;

			// On a load with rows and no selection, the grid is sorted ascending by its first
			// column, that column shows the sort direction and the first row is selected; if a row
			// is already selected, all of this is skipped.
			if ( this.IENotesDetailsControl1.notesDataGrid.Items.Count > 0 ) {
				if ( this.IENotesDetailsControl1.notesDataGrid.SelectedItems.Count == 0 ) {
					DataGridColumn sortCol = this.IENotesDetailsControl1.notesDataGrid.Columns.First();
					sortCol.SortDirection = System.ComponentModel.ListSortDirection.Ascending;
					this.IENotesDetailsControl1.notesDataGrid.Items.SortDescriptions.Add( new SortDescription( sortCol.SortMemberPath, ListSortDirection.Ascending ) );
					this.IENotesDetailsControl1.notesDataGrid.SelectedIndex = 0;
				}
			}
		}

		#endregion

		#region - Event Handlers -

		private void btn_ExportAll_Click( object sender, RoutedEventArgs e )
		{
			// Export is refused unless the status is IsRegistered; the dialog is shown modally and
			// nothing is written.
			if ( IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered ) {
				IERegisterWindowDialog rwd = new IERegisterWindowDialog();
				rwd.ShowModal();
				return;
			}

			// A null Notes collection does nothing, and no folder dialog appears.
			if ( this.notesFSI.NotesDatabase.Notes != null ) {
				string exportingStatusText = null;
				string successString = null;

				FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog() { Description = "Select the destination folder for exporting the notes." };
				DialogResult folderBrowserResult = folderBrowserDialog.ShowDialog();
				if ( folderBrowserResult == DialogResult.OK ) {
					// Each note gets its own status item and try block, so one failing note shows
					// a failure box and the loop moves on to the next note.
					foreach ( IENoteBackupItem note in this.notesFSI.NotesDatabase.Notes ) {
						exportingStatusText = "Exporting " + note.Title;
						Selmelin.MPStatusManager.MPStatusItem exportingSMSIndicator = Selmelin.MPStatusManager.CreateIndefiniteItem( exportingStatusText );

						string filePath = null;
						try {
							string tempNoteString = "";
							StringBuilder sb = new StringBuilder();
							string noteFileName = GetSanitizedNoteFileName( note );
							filePath = folderBrowserDialog.SelectedPath + "\\" + noteFileName + ".txt";
							filePath = MPUtilities.IncrementFilePathIfNeeded( filePath ); // Check for a file of the same name already existing at the destination folder, and if so let's generate a new file name incrementally
							// HTML tags are stripped from the body and AppendLine adds a trailing
							// newline; a StreamWriter given only a path writes UTF-8.
							tempNoteString = this.IENotesDetailsControl1.RemoveHTMLTags( note.body );
							sb.AppendLine( tempNoteString );

							using ( StreamWriter fs = new StreamWriter( filePath ) ) {
								fs.Write( sb.ToString() );
							}

							// Timestamps are best effort: the inner catch swallows failures so the
							// note still counts as exported. DateTime.MinValue marks an unknown
							// date and is skipped, and the dates are applied as UTC.
							try {
								if ( note.dateCreated != DateTime.MinValue ) {
									System.IO.File.SetCreationTimeUtc( filePath, note.dateCreated );
								}
								if ( note.dateModified != DateTime.MinValue ) {
									System.IO.File.SetLastWriteTimeUtc( filePath, note.dateModified );
								}
							} catch { }

							// Each exported name is prefixed with a newline, so the success body
							// lists one name per line after a leading line break.
							successString += "\n" + MPUtilities.GetFileNameFromFullPath( filePath );

							Selmelin.MPStatusManager.RemoveItem( exportingSMSIndicator );
							exportingSMSIndicator = null;
						} catch {
							Selmelin.MPStatusManager.RemoveItem( exportingSMSIndicator );
							exportingSMSIndicator = null;
							DisplayExportFailure( MPUtilities.GetFileNameFromFullPath( filePath ) );
						}
					}

					// The success box appears after the loop even when some notes failed and lists
					// only the files written; if every note failed its body is null. Because the
					// folder path is passed, Show in Folder highlights the folder itself.
					DisplayExportSuccess( successString, folderBrowserDialog.SelectedPath );
				}
			}
		}

		private void btn_ExportNote_Click( object sender, RoutedEventArgs e )
		{
			if ( IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered ) {
				IERegisterWindowDialog rwd = new IERegisterWindowDialog();
				rwd.ShowModal();
				return;
			}

			// Nothing happens without a selected row; SaveNotesFile then exports the details
			// control's current note.
			if ( this.IENotesDetailsControl1.notesDataGrid.SelectedItems.Count > 0 ) {
				SaveNotesFile();
			}
		}

		#endregion

		#region - Private Support -

		private void SaveNotesFile()
		{
			Microsoft.Win32.SaveFileDialog saveFileDialog = new Microsoft.Win32.SaveFileDialog();
			saveFileDialog.Filter = "Text Files|*.txt|All Files|*.*";
			// The suggested file name comes from the current note's title, sanitized the same way
			// as in Export All.
			saveFileDialog.FileName = GetSanitizedNoteFileName( this.IENotesDetailsControl1._currentNote );
			saveFileDialog.Title = "Save As";
			bool? userChoices = saveFileDialog.ShowDialog();
			if ( userChoices == true ) {

				if ( File.Exists( saveFileDialog.FileName ) ) {
					File.Delete( saveFileDialog.FileName );
				}

				string exportingStatusText = "Exporting " + this.IENotesDetailsControl1._currentNote.Title;
				Selmelin.MPStatusManager.MPStatusItem exportingSMSIndicator = Selmelin.MPStatusManager.CreateIndefiniteItem( exportingStatusText );

				// Unlike Export All, this path sets no file timestamps.
				try {
					string tempNoteString = "";
					StringBuilder sb = new StringBuilder();

					tempNoteString = this.IENotesDetailsControl1.RemoveHTMLTags( this.IENotesDetailsControl1._currentNote.body );
					sb.AppendLine( tempNoteString );

					using ( StreamWriter fs = new StreamWriter( saveFileDialog.FileName ) ) {
						fs.Write( sb.ToString() );
					}
				} catch {
					Selmelin.MPStatusManager.RemoveItem( exportingSMSIndicator );
					exportingSMSIndicator = null;
					DisplayExportFailure( MPUtilities.GetFileNameFromFullPath( saveFileDialog.FileName ) );
					return;
				}

				Selmelin.MPStatusManager.RemoveItem( exportingSMSIndicator );
				exportingSMSIndicator = null;
				DisplayExportSuccess( MPUtilities.GetFileNameFromFullPath( saveFileDialog.FileName ), saveFileDialog.FileName );
			}
		}

		/// <summary>
		/// Removes invalid file-system characters from the title, falls back to "note" when the
		/// result is null or empty, then passes it to ShortenStringInMiddle with a limit of 40.
		/// Example: a title whose characters are all removed yields "note".
		/// </summary>
		public static string GetSanitizedNoteFileName( IENoteBackupItem note )
		{
			string noteTitle = note.Title.RemoveInvalidFileSystemCharactersFromFileName();
			if ( noteTitle == null || noteTitle.Length == 0 ) {
				noteTitle = "note";
			}

			return noteTitle.ShortenStringInMiddle( 40 );
		}

		/// <summary>
		/// The filePath argument may be a single file or, from Export All, the destination folder;
		/// either way it is what /select highlights.
		/// </summary>
		private void DisplayExportSuccess( string successString, string filePath )
		{
			MPMessageBox successMsg = new MPMessageBox();
			successMsg.Owner = System.Windows.Application.Current.MainWindow;
			successMsg.Title = "iExplorer - Export Notes Complete";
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

		private void DisplayExportFailure( string failString )
		{
			MPMessageBox failureMsg = new MPMessageBox();
			failureMsg.Owner = System.Windows.Application.Current.MainWindow;
			failureMsg.Title = "iExplorer - Export Notes Error";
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
		/// Setting the body again first means each filter change starts from a freshly populated
		/// body before the new highlighting is applied.
		/// </summary>
		public override void FilterTextChanged( string filterTxt )
		{
			// Populate the text with the full note
			this.IENotesDetailsControl1.SetNotesBody();

			// Highlight the filter text
			HighlightFilterText( filterTxt );
		}

		/// <summary>
		/// Walks the document's content positions; at each one it lowercases the text from there to
		/// the end of its run, skips whitespace-only text, and marks the first occurrence found
		/// there in bold and red. Matching is case-insensitive because both sides are lowercased,
		/// and a match that spans two runs is not found because each search stays within one run.
		/// </summary>
		private void HighlightFilterText( string filterText )
		{
			// Make the filtered text bold and red
			string textToLower = filterText.ToLower();

			TextRange text = new TextRange( this.IENotesDetailsControl1.rtb_NotesBody.Document.ContentStart, this.IENotesDetailsControl1.rtb_NotesBody.Document.ContentEnd );
			for ( TextPointer position = text.Start.GetInsertionPosition( LogicalDirection.Forward );
				  position != null;
				  position = position.GetNextContextPosition( LogicalDirection.Forward ) ) {

				// Get the text from the current position to the end of its run
				string runText = position.GetTextInRun( LogicalDirection.Forward ).ToLower();
				if ( !String.IsNullOrWhiteSpace( runText ) ) {

					// Look for a match
					int matchFound = runText.IndexOf( textToLower );
					if ( matchFound != -1 ) {

						// Anchor the start of the search
						TextPointer selectStart = position.GetPositionAtOffset( matchFound, LogicalDirection.Forward );

						// Anchor the end of the search by traversing the length of the search term from the start of the search
						TextPointer selectEnd = selectStart.GetPositionAtOffset( textToLower.Length, LogicalDirection.Forward );

						TextRange searchRange = new TextRange( selectStart, selectEnd );

						// Apply the highlighting to the found text
						searchRange.ApplyPropertyValue( TextElement.FontWeightProperty, FontWeights.Bold );
						searchRange.ApplyPropertyValue( TextElement.ForegroundProperty, Brushes.Red );
					}
				}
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
