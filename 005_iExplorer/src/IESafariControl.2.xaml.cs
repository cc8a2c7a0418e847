/*
 * Code-behind for the Safari view of a backup. It binds the parsed Safari database's bookmark tree
 * to a details control, filters that control's child grid by search text, and exports entries to
 * CSV, TXT or a Netscape-style HTML bookmark file. SetCurrentParentFSI must run first, because it
 * stores the Safari root in safariFSI, which every export and the filter read. The CSV and TXT
 * menu handlers require a registered copy, then call ExportSafariHistoryFile, which fills
 * exportItems, asks for a path, writes rows to a temporary file and copies that file to the chosen
 * path. The chosen path is kept in filePath so the message boxes and the HTML writer can read it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.IO;
using Microsoft.Win32;
using System.Diagnostics;

using iExplorer.Database_Parsing.Backups.Safari;
using iExplorer.Database_Parsing;

using TorriVo;

using Selmelin;

using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IESafariControl.xaml
	/// </summary>
	internal partial class IESafariControl : IECenterViewAreaUserControl
	{
		#region private variables
		private IEFileSystemItem _currentFSI;
		
		/// <summary>
		/// Set only by SetCurrentParentFSI; the exports and FilterTextChanged dereference it
		/// without a null check, so they rely on that call having happened.
		/// </summary>
		private IEFSISafariRoot safariFSI;
		#endregion

		/// <summary>
		/// The flat list of rows for the last CSV/TXT export; ExportSafariHistoryFile clears and
		/// refills it on each call.
		/// </summary>
		public List<IESafariBookmarkObject> exportItems;
        /// <summary>
        /// The last path chosen in a save dialog. It is read later by ExportBookmarksToHTML and by
        /// both export message boxes, so it must be assigned before they run.
        /// </summary>
        public string filePath;

		public IESafariControl(IETabItemControl tic) : base(tic)
		{
			InitializeComponent();
			
			// Gives the details control a back-reference to this control.
			IESafariDetailsControl1.ParentSafariControl = this;
            // Created here so that ExportSafariHistoryFile can call Clear on it without a null
            // check.
            exportItems = new List<IESafariBookmarkObject>();
		}

		public IEFileSystemItem getCurrentFSI()
		{
			return _currentFSI;
		}

		public override bool NeedsProgressOverlay
		{
			get { return false; }
		}

		public override string ProgressOverlayText
		{
			get { return "Performing backup, please wait"; }
		}

        public override void SetCurrentParentFSI(IEFileSystemItem fsi)
        {
            // A direct cast, so passing any item that is not an IEFSISafariRoot throws
            // InvalidCastException.
            safariFSI = (IEFSISafariRoot)fsi;
            // Parsing runs before binding so that Bookmarks is populated when the tree view reads
            // it.
            safariFSI.safariDatabase.ParseIfNeeded();

            //Populate the IESafariDetailsControl with the bookmarks
            IESafariDetailsControl1.bookmarksTreeView.ItemsSource = safariFSI.safariDatabase.Bookmarks;
        }

		private void mi_ExportSelectedToCSV_Click(object sender, RoutedEventArgs e)
		{
			// An unregistered user only gets the registration dialog. The handler returns
			// afterwards whatever the dialog's outcome, so the export must be started again.
			if(IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered){
				//Bring up the registration window and return
                IERegisterWindowDialog regWindow = new IERegisterWindowDialog();
                regWindow.ShowModal();

				return;
			}
			// The Selected branch of ExportSafariHistoryFile casts SelectedItem and reads its
			// Children, so it is called only when something is selected.
			if(IESafariDetailsControl1.bookmarksTreeView.SelectedItem != null){
                //File handling
                ExportSafariHistoryFile(MPUtilities.ExportFileContents.Selected, MPUtilities.ExportFileType.CSV);
            }
		}

		private void mi_ExportSelectedToTXT_Click(object sender, RoutedEventArgs e)
		{
			if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
			{
				//Bring up the registration window and return
                IERegisterWindowDialog regWindow = new IERegisterWindowDialog();
                regWindow.ShowModal();

				return;
			}
            if (IESafariDetailsControl1.bookmarksTreeView.SelectedItem != null)
            {
                //File handling
                ExportSafariHistoryFile(MPUtilities.ExportFileContents.Selected, MPUtilities.ExportFileType.TXT);
            }
		}

		private void mi_ExportAllToCSV_Click(object sender, RoutedEventArgs e)
		{
			// Same registration gate as the Selected handlers, but no selection is needed because
			// All walks the whole database.
			if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
			{
				//Bring up the registration window and return
                IERegisterWindowDialog regWindow = new IERegisterWindowDialog();
                regWindow.ShowModal();

                return;
			}
            ExportSafariHistoryFile(MPUtilities.ExportFileContents.All, MPUtilities.ExportFileType.CSV);
        }

		private void mi_ExportAllToTXT_Click(object sender, RoutedEventArgs e)
		{
			if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
			{
                //Bring up the registration window and return
                IERegisterWindowDialog regWindow = new IERegisterWindowDialog();
                regWindow.ShowModal();

				return;
			}
            ExportSafariHistoryFile(MPUtilities.ExportFileContents.All, MPUtilities.ExportFileType.TXT);
		}

        /// <summary>
        /// Unlike the CSV and TXT handlers, this one has no registration check. It exports the full
        /// bookmark tree, nested folders included, instead of the flattened exportItems list.
        /// </summary>
        private void mi_ExportBookmarksToHTML_Click(object sender, RoutedEventArgs e)
        {
            SaveFileDialog svDlg = new SaveFileDialog();

            svDlg.Filter = "HTML Files|*.html|All Files|*.*";
            svDlg.FileName = "iExplorer - Exported Safari Bookmarks";
            svDlg.Title = "Save As";

            if (svDlg.ShowDialog().GetValueOrDefault() == true)
            {
                // Stored in the field because ExportBookmarksToHTML opens the writer on filePath.
                filePath = svDlg.FileName;

                if (File.Exists(filePath))
                    File.Delete(filePath);

                //Status Manager
                string fileProgressText = "iExplorer - Exporting Safari History";

                // The write runs inside the status manager's block so a progress entry is shown
                // for its duration. This path shows no success or failure message box.
                MPStatusManager.SimpleStatusBlock(fileProgressText, () =>
                {
                    ExportBookmarksToHTML(filePath);
                });
            }
        }

        /// <summary>
        /// Writes a Netscape bookmark-file header, then each top-level bookmark object through
        /// Recurse_AddBookmarkItem, then the closing HTML tag. Any exception is only logged, and
        /// the writer is closed in finally either way, so a failed export can leave a partly
        /// written file.
        /// </summary>
        private void ExportBookmarksToHTML(string filepath)
        {
            StreamWriter sw = null;
            try
            {
                List<IESafariBookmarkObject> safariBookmarks = safariFSI.safariDatabase.Bookmarks;
                // The false argument truncates any existing file, and Encoding.UTF8 matches the
                // charset declared in the META line below.
                sw = new StreamWriter(filePath, false, Encoding.UTF8);

                sw.WriteLine("<!DOCTYPE NETSCAPE-Bookmark-file-1>");
                sw.WriteLine("<HTML>");
                sw.WriteLine("<META HTTP-EQUIV=\"Content-Type\" CONTENT=\"text/html; charset=UTF-8\">");
                sw.WriteLine("<Title>Bookmarks</Title>");
                sw.WriteLine("<H1>Bookmarks</H1>");

                //Iterate through each safari object adding them into the HTML file
                if (safariBookmarks != null)
                {
                    // A null Bookmarks list still produces a valid empty file with just the header
                    // and closing tag.
                    foreach (IESafariBookmarkObject safariObject in safariBookmarks)
                        Recurse_AddBookmarkItem(sw, safariObject);
                }

                sw.WriteLine("</HTML>");
            }
            catch (Exception ex)
            {
                LogViewer.LogEvent(String.Format("Exception trying to export bookmark html to {0}.  Exception: {1}", filepath, ex.ToString()));
            }
            finally
            {
                if (sw != null)
                    sw.Close();
            }
        }

        /// <summary>
        /// Emits one bookmark object, recursing depth-first into folders. Folders become an H3
        /// heading followed by a DL list of their children; links become a single A element. A
        /// non-folder with a null URL writes nothing.
        /// </summary>
        private void Recurse_AddBookmarkItem(StreamWriter sw, IESafariBookmarkObject bo)
        {
            if (bo._isFolder)
            {
                string folderTitle = bo._name;
                // A null folder name gets a fixed placeholder, which is written unsanitized
                // because it holds no markup characters.
                if (folderTitle == null)
                    folderTitle = "(unnamed folder)";
                else
                    folderTitle = MPUtilities.SanitizeStringForHTML(folderTitle);

                sw.WriteLine("<DT><H3 FOLDED>{0}</H3>", folderTitle);
                sw.WriteLine("<DL><p>");

                // Each recursion level adds one DL nesting, so the HTML mirrors the folder depth.
                foreach (IESafariBookmarkObject childObject in bo.Children)
                    Recurse_AddBookmarkItem(sw, childObject);

                sw.WriteLine("</DL><p>");
            }
            else if (bo._url != null)
            {
                string urlString = bo._url;
                string linkTitle = bo._name;
                // A link with no name shows its URL as the visible title. The fallback is applied
                // before sanitizing, so the URL text is escaped as well.
                if (linkTitle == null)
                    linkTitle = urlString;

                linkTitle = MPUtilities.SanitizeStringForHTML(linkTitle);

                // The href is HTML-encoded separately from the title. For example,
                // "a.com/?x=1&y=2" becomes "a.com/?x=1&amp;y=2", so the ampersand does not break
                // the attribute.
                sw.WriteLine("<DT><A HREF=\"{0}\">{1}</A>", System.Net.WebUtility.HtmlEncode(urlString), linkTitle);
            }
        }

        /// <summary>
        /// Builds exportItems from the selection or from the whole database, asks for a
        /// destination, then writes either comma-separated rows or space-aligned columns. If
        /// Bookmarks is null, the method does nothing and shows no dialog.
        /// </summary>
        private void ExportSafariHistoryFile(MPUtilities.ExportFileContents fileContents, MPUtilities.ExportFileType fileType)
        {
            if(safariFSI.safariDatabase.Bookmarks != null)
            {
                //Empty the list just to be sure
                exportItems.Clear();

                switch (fileContents)
                {
                    case MPUtilities.ExportFileContents.Selected:
                        // The callers check that SelectedItem is non-null before reaching this
                        // cast.
                        IESafariBookmarkObject selectedItem = (IESafariBookmarkObject)IESafariDetailsControl1.bookmarksTreeView.SelectedItem;

                        // A selected item with no children ends the export before any save dialog
                        // appears, so single leaf rows cannot be exported this way.
                        if (selectedItem.Children != null && selectedItem.Children.Count > 0)
                        {
                            // History children are per-day containers, so their children are added
                            // to get the actual visits. Any other selection contributes only its
                            // direct children, without recursing into subfolders.
                            if (selectedItem.Name == "History")
                            {
                                foreach (IESafariBookmarkObject historyItems in selectedItem.Children)
                                {
                                    foreach (IESafariBookmarkObject items in historyItems.Children)
                                    {
                                        exportItems.Add(items);
                                    }
                                }
                            }
                            else
                            {
                                foreach (IESafariBookmarkObject items in selectedItem.Children)
                                {
                                    exportItems.Add(items);
                                }
                            }
                        }
                        else
                        {
                            return;
                        }

                        break;
                    // Only top-level items named "Bookmarks" or "History" are collected; any other
                    // top-level item is skipped. Bookmarks contributes its direct children only,
                    // so entries inside subfolders are represented by the folder object itself.
                    case MPUtilities.ExportFileContents.All:
                        //Add the bookmarks to the export list
                        foreach (IESafariBookmarkObject safObj in safariFSI.safariDatabase.Bookmarks)
                        {
                            if (safObj.Name == "Bookmarks")
                            {
                                foreach (IESafariBookmarkObject childItems in safObj.Children)
                                {
                                    exportItems.Add(childItems);
                                }
                            }
                            else if (safObj.Name == "History")
                            {
                                //History items are grouped in daily containers, so add their children
                                foreach (IESafariBookmarkObject dailyContainers in safObj.Children)
                                {
                                    foreach (IESafariBookmarkObject historyItems in dailyContainers.Children)
                                    {
                                        exportItems.Add(historyItems);
                                    }
                                }
                            }
                        }
                        break;
                }

                // The filter set below matches the requested file type; the default file name is
                // the same for both CSV and TXT.
                SaveFileDialog svDlg = new SaveFileDialog();

                switch (fileType)
                {
                    case MPUtilities.ExportFileType.CSV:
                        svDlg.Filter = "CSV Files|*.csv|All Files|*.*";
                        break;
                    case MPUtilities.ExportFileType.TXT:
                        svDlg.Filter = "Text Files|*.txt|All Files|*.*";
                        break;
                    case MPUtilities.ExportFileType.HTML:
                        svDlg.Filter = "HTML Files|*.html|All Files|*.*";
                        break;
                }

                svDlg.FileName = "iExplorer - Exported Safari History";
                svDlg.Title = "Save As";

                if (svDlg.ShowDialog().GetValueOrDefault() == true)
                {
                    filePath = svDlg.FileName;

                    // The existing file is deleted because the File.Copy below does not overwrite
                    // and would throw if the destination still existed.
                    if (File.Exists(filePath))
                        File.Delete(filePath);

                    //Status Manager
                    string fileProgressText = "iExplorer - Exporting Safari History";
                    // Created before writing and removed in both the try and catch paths of each
                    // case, so it is not left behind when an export fails.
                    MPStatusManager.MPStatusItem statusItem = MPStatusManager.CreateIndefiniteItem(fileProgressText);

                    switch (fileType)
                    {
                        case MPUtilities.ExportFileType.CSV:
                            try
                            {
                                string temporaryFilePath = null;
                                string rowText = null;

                                //Need to create the file in a temporary location first, then write it over once its finished
                                temporaryFilePath = MPUtilities.ReturnTempFilePath(".csv");

                                foreach(IESafariBookmarkObject thisBookmark in exportItems)
                                {
                                    // Each row is written in UTF-16 (Encoding.Unicode) and ends
                                    // with "\n" only, unlike the TXT export, which uses
                                    // Environment.NewLine. Fields are joined with commas and are
                                    // quoted when they contain a comma, quote or line break.
                                    rowText = CsvField(thisBookmark.Name) + "," + CsvField(thisBookmark.URL) + "," + CsvField(thisBookmark.Visits) + "," + CsvField(thisBookmark.DateVisited) + "\n";
                                    // Each row opens, appends to and closes the temporary file, so
                                    // rows accumulate in order across the loop.
                                    File.AppendAllText(temporaryFilePath, rowText, Encoding.Unicode);
                                }

                                //Now copy over the file
                                File.Copy(temporaryFilePath, filePath);

                                // The status entry is removed before the modal result box opens.
                                MPStatusManager.RemoveItem(statusItem);
                                statusItem = null;

                                DisplayExportSuccess();

                            }
                            catch
                            {
                                MPStatusManager.RemoveItem(statusItem);
                                statusItem = null;

                                DisplayExportFailure();
                            }
                            break;
                        case MPUtilities.ExportFileType.TXT:
                            try
                            {
                                string temporaryFilePath = null;
                                string rowText = null;

                                //We will be padding the text with empty space so everything will line up in the txt file.
                                //We must find the longest lines of text

                                int pageTitleRowLength = "Page Title".Length;
                                int urlRowLength = "URL".Length;
                                int visitsRowLength = "Visits".Length;
                                int lastVisitedRowLength = "Last Visited".Length;

                                foreach(IESafariBookmarkObject thisBookmark in exportItems)
                                {
                                    // Widens each column to its longest non-empty value. For
                                    // example, a longest title of 25 characters gives a title
                                    // column of 25, which becomes 27 after the padding below.
                                    if (!String.IsNullOrEmpty(thisBookmark.Name) && thisBookmark.Name.Length > pageTitleRowLength)
                                        pageTitleRowLength = thisBookmark.Name.Length;
                                    if (!String.IsNullOrEmpty(thisBookmark.URL) && thisBookmark.URL.Length > urlRowLength)
                                        urlRowLength = thisBookmark.URL.Length;
                                    if (!String.IsNullOrEmpty(thisBookmark.Visits) && thisBookmark.Visits.Length > visitsRowLength)
                                        visitsRowLength = thisBookmark.Visits.Length;
                                    if (!String.IsNullOrEmpty(thisBookmark.DateVisited) && thisBookmark.DateVisited.Length > lastVisitedRowLength)
                                        lastVisitedRowLength = thisBookmark.DateVisited.Length;
                                }
                                //We want a minimum of 2 spaces between each, so add 2 to each sum
                                pageTitleRowLength = pageTitleRowLength + 2;
                                urlRowLength = urlRowLength + 2;
                                visitsRowLength = visitsRowLength + 2;
                                lastVisitedRowLength = lastVisitedRowLength + 2;

                                temporaryFilePath = MPUtilities.ReturnTempFilePath(".txt");

                                //Header row
                                rowText = "";
                                // PadRight never truncates, so the longest value in each column
                                // ends exactly two spaces before the next column starts.
                                rowText = rowText + "Page Title".PadRight(pageTitleRowLength);
                                rowText = rowText + "URL".PadRight(urlRowLength);
                                rowText = rowText + "Visits".PadRight(visitsRowLength);
                                rowText = rowText + "Last Visited".PadRight(lastVisitedRowLength);
                                rowText = rowText + Environment.NewLine;

                                File.AppendAllText(temporaryFilePath, rowText, Encoding.Unicode);

                                foreach(IESafariBookmarkObject thisBookmark in exportItems)
                                {
                                    rowText = "";
                                    // Empty or null fields are padded to full width so the
                                    // following columns stay aligned.
                                    if (!String.IsNullOrEmpty(thisBookmark.Name))
                                        rowText = rowText + thisBookmark.Name.PadRight(pageTitleRowLength);
                                    else
                                        rowText = rowText + "".PadRight(pageTitleRowLength);

                                    if (!String.IsNullOrEmpty(thisBookmark.URL))
                                        rowText = rowText + thisBookmark.URL.PadRight(urlRowLength);
                                    else
                                        rowText = rowText + "".PadRight(urlRowLength);

                                    if (!String.IsNullOrEmpty(thisBookmark.Visits))
                                        rowText = rowText + thisBookmark.Visits.PadRight(visitsRowLength);
                                    else
                                        rowText = rowText + "".PadRight(visitsRowLength);

                                    if (!String.IsNullOrEmpty(thisBookmark.DateVisited))
                                        rowText = rowText + thisBookmark.DateVisited.PadRight(lastVisitedRowLength);
                                    else
                                        rowText = rowText + "".PadRight(lastVisitedRowLength);
                                    
                                    // TXT rows end with Environment.NewLine, while CSV rows above
                                    // end with "\n" only.
                                    rowText = rowText + Environment.NewLine;
                                    File.AppendAllText(temporaryFilePath, rowText, Encoding.Unicode);
                                }

                                //Now copy over the file
                                File.Copy(temporaryFilePath, filePath);

                                MPStatusManager.RemoveItem(statusItem);
                                statusItem = null;

                                DisplayExportSuccess();
                            }
                            catch
                            {
                                MPStatusManager.RemoveItem(statusItem);
                                statusItem = null;

                                DisplayExportFailure();
                            }
                            break;
                    }
                    
                }
            }
        }

        /// <summary>
        /// Shows the saved file name with a "Show in Folder" button. It reads filePath, so it must
        /// run after a save dialog has set it.
        /// </summary>
        private void DisplayExportSuccess()
        {
            MPMessageBox msgBox = new MPMessageBox();
            msgBox.Owner = Application.Current.MainWindow;
            msgBox.Title = "iExplorer - Export Safari History";
            msgBox.MessageHeaderText = "iExplorer successfully finished exporting the following files:";
            msgBox.MessageBodyText = MPUtilities.GetFileNameFromFullPath(filePath);
            msgBox.LeftButtonText = "Show in Folder";
            msgBox.RightButtonText = "OK";
            msgBox.RightButtonFocus();
            msgBox.DontShowText = null;

            msgBox.Display();

            if (msgBox.Result == MPMessageBox.MessageBoxResult.Left)
                Process.Start("explorer.exe", "/select, \"" + filePath + "\"");
        }

        private void DisplayExportFailure()
        {
            MPMessageBox msgBox = new MPMessageBox();
            msgBox.Owner = Application.Current.MainWindow;
            msgBox.Title = "iExplorer - Export Safari History";
            msgBox.MessageHeaderText = "An error occured while trying to export the following file:";
            msgBox.MessageBodyText = MPUtilities.GetFileNameFromFullPath(filePath);
            // Only the OK button is shown, so Result is not inspected after Display.
            msgBox.LeftButtonVisibility = false;
            msgBox.RightButtonText = "OK";
            msgBox.RightButtonFocus();
            msgBox.DontShowText = null;

            msgBox.Display();
        }

        /// <summary>
        /// Quotes a CSV field only when needed. Null becomes an empty field. A value containing a
        /// comma, quote, CR or LF is wrapped in quotes with inner quotes doubled: a,"b" becomes
        /// "a,""b""". Any other value is returned unchanged.
        /// </summary>
        private static string CsvField(string value)
        {
            if (value == null)
                return "";
            if (value.IndexOfAny(new char[] { ',', '"', '\n', '\r' }) < 0)
                return value;
            return "\"" + value.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>
        /// Rebuilds the child grid from the current details item, keeping rows where any of the
        /// four text fields contains the filter. Both sides are upper-cased, so matching ignores
        /// case. An empty filter matches every row because Contains("") is true. Nothing happens if
        /// no item is shown.
        /// </summary>
        public override void FilterTextChanged(string filterTxt)
        {
            if (IESafariDetailsControl1.thisBookmark != null)
            {
                //Create a new List to be displayed in the child grid view
                List<IESafariBookmarkObject> _thisBookmark = new List<IESafariBookmarkObject>();

                // Enables the search box the first time filtering runs while it is still disabled.
                if(ParentTabItemControl.tb_Search.IsEnabled == false)
                {
                    ParentTabItemControl.SetupSearchBox(true, "Search Safari");
                }

                // Selects the first grid row before ItemsSource is replaced below.
                if(safariFSI.safariDatabase.Bookmarks.Count > 0)
                    IESafariDetailsControl1.bookmarksChildrenDataGrid.SelectedIndex = 0;

                filterTxt = filterTxt.ToUpper();

                // History is two levels deep (day containers holding visits), so the filter
                // flattens it across all days into one list.
                if (IESafariDetailsControl1.thisBookmark.Name == "History")
                {
                    //We need to iterate
                    foreach (IESafariBookmarkObject obj in IESafariDetailsControl1.thisBookmark.Children)
                    {
                        //obj is of type IESafariBookmarkObject
                        //Put the filtered object into the list
                        _thisBookmark.AddRange(obj.Children.Where(x => (x.Name ?? "").ToUpper().Contains(filterTxt) ||
                            (x.URL ?? "").ToUpper().Contains(filterTxt) || (x.Visits ?? "").ToUpper().Contains(filterTxt) || (x.DateVisited ?? "").ToUpper().Contains(filterTxt)));
                    }

                    //Set the Grids source
                    IESafariDetailsControl1.bookmarksChildrenDataGrid.ItemsSource = _thisBookmark;
                }
                else
                {
                    // A leaf item has no Children list; it is shown alone, unfiltered, and the
                    // search box is disabled because there is nothing to filter.
                    if (IESafariDetailsControl1.thisBookmark.Children != null)
                    {
                        _thisBookmark.AddRange(IESafariDetailsControl1.thisBookmark.Children.Where(x => (x.Name ?? "").ToUpper().Contains(filterTxt) ||
                            (x.URL ?? "").ToUpper().Contains(filterTxt) || (x.Visits ?? "").ToUpper().Contains(filterTxt) || (x.DateVisited ?? "").ToUpper().Contains(filterTxt)));
                    }
                    else
                    {
                        _thisBookmark.Add(IESafariDetailsControl1.thisBookmark);
                        ParentTabItemControl.SetupSearchBox(false, "");
                    }

                    //Set the Grids source
                    IESafariDetailsControl1.bookmarksChildrenDataGrid.ItemsSource = _thisBookmark;
                }
            }
        }
    }
}
