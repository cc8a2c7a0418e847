/*
 * Exports Safari history as CSV or padded plain text, and Safari bookmarks as an HTML bookmark
 * file. ExportHistory and ExportBookmarks each check registration and a non-empty list, then ask
 * for a save path and clear any existing file. Each then starts a new instance with only one of
 * HistoryItems or Bookmarks set. The root task's StartAction chooses the history or bookmark
 * writer by which list is non-null. History is written inside a child IETask that tracks progress,
 * while bookmarks are written directly on the root task. Continuations alert on faulted child
 * tasks, reveal the file after success and always show the completion snack.
 */
using System;
using System.Linq;

using System.Collections.Generic;
using iExplorer.Database_Parsing.Backups.Safari;

using System.IO;
using System.Threading.Tasks;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;

using static iExplorer.Utilities.IEBackupUtilities;
using static iExplorer.Utilities.MPUtilities;

namespace iExplorer.Tasks.UserActionTasks.Safari
{
    public class UserActionExportSafari : UserActionTask
    {
        private List<IESafariBookmarkObject> _historyItems;

        /// <summary>
        /// Non-null only for history exports. StartAction uses that to choose the history writer.
        /// </summary>
        public List<IESafariBookmarkObject> HistoryItems
        {
            get => _historyItems;
            private set
            {
                if(Equals(_historyItems, value)) return;
                _historyItems = value;
                OnPropertyChanged(nameof(HistoryItems));
            }
        }

        private List<IESafariBookmarkObject> _bookmarks;

        /// <summary>
        /// Non-null only for bookmark exports. Its items may be folders whose Children are written
        /// recursively.
        /// </summary>
        public List<IESafariBookmarkObject> Bookmarks
        {
            get => _bookmarks;
            private set
            {
                if(Equals(_bookmarks, value)) return;
                _bookmarks = value;
                OnPropertyChanged(nameof(Bookmarks));
            }
        }

        private SafariExportType _exportType;

        public SafariExportType ExportType
        {
            get => _exportType;
            private set
            {
                if(_exportType == value) return;
                _exportType = value;
                OnPropertyChanged(nameof(ExportType));
            }
        }

        private string _targetFilePath;

        public string TargetFilePath
        {
            get => _targetFilePath;
            private set
            {
                if(string.Equals(_targetFilePath, value, StringComparison.Ordinal)) return;
                _targetFilePath = value;
                OnPropertyChanged(nameof(TargetFilePath));
            }
        }

        /// <summary>
        /// exportType chooses both the suggested extension and the dialog filter. It is also stored
        /// for the child task's switch, where any type other than Csv is written by the text
        /// writer.
        /// </summary>
        public static void ExportHistory(List<IESafariBookmarkObject> historyItems, SafariExportType exportType)
        {
            if(RegistrationManager.AssertRegistrationRequired(false, "Safari Export")) return;
            if((historyItems?.Count ?? 0) <= 0)
            {
                Snack.QueueMessage("Cannot export empty selection");
                return;
            }

            // For Csv this suggests "iExplorer - Exported Safari History.csv", because the base
            // name has no dot for ChangeExtension to replace.
            var fileName = Path.ChangeExtension("iExplorer - Exported Safari History", FileExtension(exportType));
            var saveFileDialog1 = new System.Windows.Forms.SaveFileDialog
            {
                Title = @"Save As",
                Filter = FileDialogFilter(exportType),
                FileName = fileName
            };
            if(saveFileDialog1.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;
            // Any existing file at the chosen path is removed first. If that fails, the helper's
            // false return stops the export.
            if(!DeleteFileForOverwriteOrAlert(saveFileDialog1.FileName)) return;
            new UserActionExportSafari
            {
                HistoryItems = historyItems,
                ExportType = exportType,
                TargetFilePath = saveFileDialog1.FileName
            }.Start();
        }

        /// <summary>
        /// Bookmarks are always written as HTML, so the type is fixed here rather than passed in.
        /// </summary>
        public static void ExportBookmarks(List<IESafariBookmarkObject> bookmarks)
        {
            if(RegistrationManager.AssertRegistrationRequired(false, "Safari Export")) return;
            if((bookmarks?.Count ?? 0) <= 0)
            {
                Snack.QueueMessage("Cannot export empty selection");
                return;
            }

            var fileName = Path.ChangeExtension("iExplorer - Exported Safari Bookmarks",
                FileExtension(SafariExportType.Html));

            var saveFileDialog1 = new System.Windows.Forms.SaveFileDialog
            {
                Title = @"Save As",
                Filter = FileDialogFilter(SafariExportType.Html),
                FileName = fileName
            };
            if(saveFileDialog1.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;
            if(!DeleteFileForOverwriteOrAlert(saveFileDialog1.FileName)) return;
            new UserActionExportSafari
            {
                Bookmarks = bookmarks,
                ExportType = SafariExportType.Html,
                TargetFilePath = saveFileDialog1.FileName
            }.Start();
        }

        #region overrides

        /// <summary>
        /// All three continuations are attached directly to the root task, so none of them waits
        /// for another.
        /// </summary>
        private UserActionExportSafari() : base(null)
        {
            Task = new Task(StartAction);
            // Stays silent if any child was cancelled. Otherwise it lists the first exception
            // message of every faulted child, with blank lines between them. A bookmark export
            // pushes no child task, so its errors never appear in this alert.
            Task.ContinueWith(t2 =>
            {
                if(ChildTasks.Any(x => x.Task.IsCanceled)) return;
                if(ChildTasks.Any(x => x.Task.IsFaulted))
                {
                    var front = "Export completed with the following errors: \r\n\r\n";
                    var back = ChildTasks.Where(x => x.Task.IsFaulted)
                        .Select(x => x.Task.Exception.Messages().First()).Join("\r\n\r\n");
                    Alert.Show("Safari Export Complete", front + back);
                }
            }, TaskContinuationOptions.NotOnCanceled);
            Task.ContinueWith(t =>
            {
                // Runs only when the root task ran to completion. An exception escaping
                // StartAction therefore opens nothing.
                RevealInExplorer(TargetFilePath);
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
            Task.ContinueWith(t => { ShowCompletionSnack(); });
        }

        public override string CompletionSnack => Task.IsCanceled ? "Safari export cancelled" : "Safari export complete";

        public override string Description => "Exporting Safari: ";
        public override bool HasFiniteProgress => true;

        #endregion

        #region task chain

        /// <summary>
        /// Column titles shared by both history formats. Their order must match GetColumnValues,
        /// and their lengths of 10, 3, 6 and 12 are the starting widths of the text columns.
        /// </summary>
        private string[] Headers { get; } = new[]
        {"Page Title", "URL", "Visits", "Last Visited"};

        /// <summary>
        /// Each factory sets only one of the two lists, so exactly one branch runs per export.
        /// </summary>
        private void StartAction()
        {
            if(HistoryItems != null) ExportHistoryAction();
            if(Bookmarks != null) ExportBookmarksAction();
        }

        /// <summary>
        /// ProgressMax is set to the item count before the child task starts, so each written row
        /// advances progress by one.
        /// </summary>
        private void ExportHistoryAction()
        {
            CancelToken.ThrowIfCancellationRequested();
            ProgressValue = 0;
            ProgressMax = HistoryItems.Count();
            var csvTask = new IETask(() =>
            {
                switch(ExportType)
                {
                    case SafariExportType.Csv:
                        ExportToCsv();
                        break;
                    default:
                        ExportToTxt();
                        break;
                }
            }, $@"Saving {Path.GetFileName(TargetFilePath)}");

            // The task is pushed before starting so the error continuation can find it.
            // StartAndWait holds StartAction until the file is written, and the final check lets a
            // cancellation surface afterwards.
            ChildTasks.Push(csvTask);
            csvTask.StartAndWait();
            CancelToken.ThrowIfCancellationRequested();
        }

        private void ExportToCsv()
        {
            using(StreamWriter file = File.CreateText(TargetFilePath))
            {
                // The header goes through JoinValuesAsCSVRow just like the data rows, so both are
                // joined the same way.
                file.WriteLine(JoinValuesAsCSVRow(Headers));
                foreach(var hi in HistoryItems)
                {
                    // Cancellation is checked before each row. If it throws, the using block still
                    // closes the partly written file.
                    CancelToken.ThrowIfCancellationRequested();
                    file.WriteLine(JoinValuesAsCSVRow(GetColumnValues(hi)));
                    ProgressValue++;
                }
            }
        }

        private void ExportToTxt()
        {
            var widths = Headers.Select(s => s.Length);
            // Each pass keeps the wider of the current width and this item's value, evaluated at
            // once (as the call history export does): a chain of deferred Zips, one per item,
            // would be re-walked for every row and nest as deep as the history is long. Zip stops
            // at the shorter side, so both sides must stay four long. For example, a 40-character
            // URL makes column two 40 wide.
            HistoryItems.ForEach(hi => { widths = GetColumnValues(hi).Zip(widths, MeasureColumnWidth).ToList(); });
            // Two spaces of gap are added after every column, the last one included, so a column
            // whose widest value is 40 characters becomes 42 wide. This Select is deferred and
            // re-runs over the four-item list each time widths is enumerated below.
            widths = widths.Select(w => w + 2);
            using(StreamWriter file = File.CreateText(TargetFilePath))
            {
                // Headers are padded with the same widths as the rows so each title sits above its
                // column; with a 42-wide URL column, "URL" is followed by 39 spaces.
                file.WriteLine(string.Join("", Headers.Zip(widths, (h, w) => h.PadRight(w))));
                foreach(var hi in HistoryItems)
                {
                    CancelToken.ThrowIfCancellationRequested();
                    // A null value, such as a missing visit date, is written as blank padding so
                    // the columns after it stay aligned.
                    file.WriteLine(
                        string.Join("", GetColumnValues(hi).Zip(widths, (v, w) => (v ?? "").PadRight(w)))
                    );
                    ProgressValue++;
                }
            }
        }

        /// <summary>
        /// Treats a null value as zero length, so nulls never widen a column. Zip calls it with the
        /// item's value first and the running width second.
        /// </summary>
        public int MeasureColumnWidth(string newValue, int existingWidth)
        {
            return Math.Max(newValue?.Length ?? 0, existingWidth);
        }

        /// <summary>
        /// Returns the four cells in Headers order. The "g" format gives the short date and short
        /// time in the current culture, and the cell stays null when there is no visit date.
        /// </summary>
        public string[] GetColumnValues(IESafariBookmarkObject hi)
        {
            return new[]
            {
                hi.Name,
                hi.URL,
                hi.VisitsString,
                hi.DateVisited?.ToString("g")
            };
        }

        /// <summary>
        /// Writes the Netscape bookmark file layout that browsers import: a fixed header, then the
        /// bookmark tree, then the closing tag. It runs on the root task itself, with no child
        /// task, progress count or cancellation check.
        /// </summary>
        private void ExportBookmarksAction()
        {
            using(StreamWriter writer = File.CreateText(TargetFilePath))
            {
                writer.WriteLine("<!DOCTYPE NETSCAPE-Bookmark-file-1>");
                writer.WriteLine("<HTML>");
                writer.WriteLine("<META HTTP-EQUIV=\"Content-Type\" CONTENT=\"text/html; charset=UTF-8\">");
                writer.WriteLine("<Title>Bookmarks</Title>");
                writer.WriteLine("<H1>Bookmarks</H1>");
                Bookmarks.ForEach(b => { WriteBookmarkItem(writer, b); });
                writer.WriteLine("</HTML>");
            }
        }

        /// <summary>
        /// A folder writes its heading, opens a DL list, writes each child through this same
        /// method, then closes the list, so nesting in the file follows the folder tree. A folder
        /// with a null name is labelled "(unnamed folder)".
        /// </summary>
        private void WriteBookmarkItem(StreamWriter writer, IESafariBookmarkObject bo)
        {
            if(bo.IsFolder)
            {
                writer.WriteLine($@"<DT><H3 FOLDED>{SanitizeStringForHTML(bo.Name ?? "(unnamed folder)")}</H3>");
                writer.WriteLine("<DL><p>");
                bo.Children.ForEach(b => { WriteBookmarkItem(writer, b); });
                writer.WriteLine("</DL><p>");
            }
            else
            {
                // A leaf without a URL is skipped entirely. One with a null or empty name shows
                // its URL as the link text. The URL is HTML-encoded for the attribute, and the
                // text goes through SanitizeStringForHTML.
                if(bo.Url == null) return;
                writer.WriteLine($@"<DT><A HREF=""{System.Net.WebUtility.HtmlEncode(bo.Url)}"">{SanitizeStringForHTML(string.IsNullOrEmpty(bo.Name) ? bo.Url : bo.Name)}</A>");
            }
        }

        #endregion

        #region statics

        /// <summary>
        /// Maps each of the three types to its file extension. An unlisted value throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public static string FileExtension(SafariExportType exportType)
        {
            switch(exportType)
            {
                case SafariExportType.Csv:
                    return ".csv";
                case SafariExportType.Txt:
                    return ".txt";
                case SafariExportType.Html:
                    return ".html";
            }
            throw new ArgumentOutOfRangeException();
        }

        /// <summary>
        /// Returns the save-dialog filter, one description|pattern pair per type.
        /// </summary>
        public static string FileDialogFilter(SafariExportType exportType)
        {
            switch(exportType)
            {
                case SafariExportType.Csv:
                    return "CSV Files|*.csv";
                case SafariExportType.Txt:
                    return "TXT Files|*.txt";
                case SafariExportType.Html:
                    return "HTML Files|*.html";
            }
            throw new ArgumentOutOfRangeException();
        }

        /// <summary>
        /// Parses only "csv" and "txt", ignoring case. Any other text, "html" included, throws
        /// ArgumentOutOfRangeException, and a null string throws from ToLower.
        /// </summary>
        public static SafariExportType ExportTypeWithString(string str)
        {
            switch(str.ToLower())
            {
                case "csv":
                    return SafariExportType.Csv;
                case "txt":
                    return SafariExportType.Txt;
            }
            throw new ArgumentOutOfRangeException();
        }

        #endregion
    }
}
