/*
 * Exports notes as TXT or PDF files as a background user action. Three static entry points handle
 * a single note, one folder, or a list of accounts: each checks registration, validates the
 * selection, asks for a destination, then builds an instance with only the matching properties set
 * and starts it. The task runs StartAction, which loads notes in child tasks, asks once for a
 * password if needed, and writes each note through ExportNoteAction on an STA child task.
 * Continuations then report faulted child tasks, reveal the output, and show a completion snack.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.IO.Packaging;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Documents;
using System.Windows.Forms;
using System.Windows.Threading;
using System.Windows.Xps;
using System.Windows.Xps.Packaging;
using iExplorer.Database_Parsing.Backups.Notes;
using iExplorer.Database_Parsing.Backups.Notes.Notes;
using iExplorer.Main_Window.Special_Views.Backup.Notes;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;
using iExplorer.SUtilities;
using PdfSharp.Xps;
using PasswordEntryDialog = iExplorer.Main_Window.Special_Views.Backup.Notes.PasswordEntryDialog;

namespace iExplorer.Tasks.UserActionTasks.Notes
{
	public class UserActionExportNotes : UserActionTask
	{
		/// <summary>
		/// Which of Accounts, Folder or Note is non-null decides the export mode in StartAction;
		/// each factory sets exactly one of them.
		/// </summary>
		private List<NoteAccount> _accounts;
		private NoteFolder _folder;
		private Note _note;
		private NoteExportType _exportType;
		private string _targetFilePath;
		private string _targetDirectory;

		/// <summary>
		/// Reads the main task's canceled state, so it is only meaningful once the task has
		/// finished.
		/// </summary>
		public override string CompletionSnack => !Task.IsCanceled ? "Note export complete" : "Note export cancelled";

		public override string Description => "Exporting Notes: ";

		public List<NoteAccount> Accounts
		{
			get { return _accounts; }
			private set
			{
				if (Equals(_accounts, value)) return;
				_accounts = value;
				OnPropertyChanged();
			}
		}

		public NoteFolder Folder
		{
			get { return _folder; }
			private set
			{
				if (Equals(_folder, value)) return;
				_folder = value;
				OnPropertyChanged();
			}
		}

		public Note Note
		{
			get { return _note; }
			private set
			{
				if (Equals(_note, value)) return;
				_note = value;
				OnPropertyChanged();
			}
		}

		public NoteExportType ExportType
		{
			get { return _exportType; }
			private set
			{
				if (_exportType == value) return;
				_exportType = value;
				OnPropertyChanged();
			}
		}

		public string TargetFilePath
		{
			get { return _targetFilePath; }
			private set
			{
				if (string.Equals(_targetFilePath, value)) return;
				_targetFilePath = value;
				OnPropertyChanged();
			}
		}

		public string TargetDirectory
		{
			get { return _targetDirectory; }
			private set
			{
				if (string.Equals(_targetDirectory, value)) return;
				_targetDirectory = value;
				OnPropertyChanged();
			}
		}

		public override bool HasFiniteProgress => false;

		public static void ExportNote(Note note, NoteExportType exportType)
		{
			// A true result from the registration check ends the export before any dialog opens.
			if (RegistrationManager.AssertRegistrationRequired(false, "Notes Export")) return;

			if (note == null)
			{
				Snack.QueueMessage("Cannot export null selection");
				return;
			}

			// The extension is appended, so "v1.2" becomes "v1.2.txt".
			var fileName = Ext.SanitizeFilename(note.TitleForExport) + FileExtension(exportType);
			var dialog = new SaveFileDialog
			{
				Title = "Save As",
				Filter = FileDialogFilter(exportType),
				FileName = fileName
			};
			if (dialog.ShowDialog() != DialogResult.OK)
				return;
			// An existing file at the chosen path is deleted before the export starts; if the
			// helper returns false, nothing is exported.
			if (!MPUtilities.DeleteFileForOverwriteOrAlert(dialog.FileName))
				return;

			var userAction = new UserActionExportNotes
			{
				Note = note,
				ExportType = exportType,
				TargetFilePath = dialog.FileName
			};
			userAction.Start();
		}

		public static void ExportFolder(NoteFolder folder, NoteExportType exportType)
		{
			if (RegistrationManager.AssertRegistrationRequired(false, "Notes Export")) return;

			// A null folder counts as zero children, so null and empty selections get the same
			// message.
			if ((folder?.ChildrenCount ?? 0) <= 0)
			{
				Snack.QueueMessage("Cannot export empty selection");
				return;
			}

			var dialog = new FolderBrowserDialog
			{
				Description = "Select destination directory",
			};
			if (dialog.ShowDialog() != DialogResult.OK)
				return;

			// TargetFilePath stays null here, so the reveal continuation falls back to
			// TargetDirectory.
			var userAction = new UserActionExportNotes
			{
				ExportType = exportType,
				Folder = folder,
				TargetDirectory = dialog.SelectedPath
			};
			userAction.Start();
		}

		public static void ExportAccounts(List<NoteAccount> accounts, NoteExportType exportType)
		{
			if (RegistrationManager.AssertRegistrationRequired(false, "Notes Export")) return;

			if ((accounts?.Count ?? 0) <= 0)
			{
				Snack.QueueMessage("Cannot export empty selection");
				return;
			}

			var dialog = new FolderBrowserDialog
			{
				Description = "Select destination directory",
			};
			if (dialog.ShowDialog() != DialogResult.OK)
				return;

			var userAction = new UserActionExportNotes
			{
				ExportType = exportType,
				Accounts = accounts,
				TargetDirectory = dialog.SelectedPath
			};
			userAction.Start();
		}

		/// <summary>
		/// Instances come only from the static factories, which set properties in the initializer
		/// before Start, so StartAction sees them already filled.
		/// </summary>
		private UserActionExportNotes() : base()
		{
			Task = new Task(StartAction);
			// Runs unless the main task was canceled. It stays silent if any child task was
			// canceled, and otherwise joins the first exception message of each faulted child,
			// separated by blank lines, into one alert; two locked notes give two paragraphs.
			Task.ContinueWith(
				t2 =>
				{
					if (ChildTasks.Any(x => x.Task.IsCanceled))
						return;

					if (ChildTasks.Any(x => x.Task.IsFaulted))
					{
						const string start = "Export completed with the following errors: \r\n\r\n";
						var joined = ChildTasks.Where(x => x.Task.IsFaulted)
							.Select(x => x.Task.Exception.Messages().First())
							.Join("\r\n\r\n");
						Alert.Show("Note Export Complete", start + joined);
					}
				},
				TaskContinuationOptions.NotOnCanceled);

			Task.ContinueWith(
				t => MPUtilities.RevealInExplorer(TargetFilePath ?? TargetDirectory),
				TaskContinuationOptions.OnlyOnRanToCompletion);

			// Has no continuation options, so the snack appears whatever the final status,
			// including cancellation.
			Task.ContinueWith(t => ShowCompletionSnack());
		}

		/// <summary>
		/// The factories set only one of these properties, so one branch runs per export.
		/// </summary>
		private void StartAction()
		{
			if (Accounts != null) ExportAccountsAction();
			if (Folder != null) ExportFolderAction();
			if (Note != null) ExportNoteAction(Note, TargetFilePath);
		}

		/// <summary>
		/// Any enum value other than Txt or Pdf throws, and so does FileDialogFilter below.
		/// </summary>
		public static string FileExtension(NoteExportType exportType)
		{
			switch (exportType)
			{
				case NoteExportType.Txt:
					return ".txt";
				case NoteExportType.Pdf:
					return ".pdf";
				default:
					throw new ArgumentOutOfRangeException();
			}
		}

		public static string FileDialogFilter(NoteExportType exportType)
		{
			switch (exportType)
			{
				case NoteExportType.Txt:
					return "TXT Files|*.txt";
				case NoteExportType.Pdf:
					return "PDF Files|*.pdf";
				default:
					throw new ArgumentOutOfRangeException();
			}
		}

		public static NoteExportType NoteExportTypeWithString(string str)
		{
			// Matching is case-insensitive, so "PDF" gives Pdf; any other text throws, and a null
			// string fails on ToLower.
			switch (str.ToLower())
			{
				case "txt":
					return NoteExportType.Txt;
				case "pdf":
					return NoteExportType.Pdf;
				default:
					throw new ArgumentOutOfRangeException();
			}
		}

		private void ExportNoteAction(Note note, string targetFilePath)
		{
			// Checking before and after each note lets a cancel between notes stop the loop in
			// PerformFoldersExport.
			CancelToken.ThrowIfCancellationRequested();

			// The work runs on an STA thread because the PDF path builds WPF flow documents and
			// XPS writers, which need one.
			var childTask = new IETask(StaTask.CreateNew(() =>
			{
				// The thrown exception marks this child task faulted; its message is what the
				// constructor's continuation shows in the alert.
				if (note.IsEncrypted && !note.Decryptor.HasValidKey)
				{
					throw new Exception("Note " + note.Title.TruncateWithEllipsis(10) + " could not be exported because it is locked. Please enter the password to unlock it.");
				}

				if (ExportType == NoteExportType.Pdf) ExportNoteToPdf(note, targetFilePath);
				else ExportNoteToTxt(note, targetFilePath);

				// Timestamps are set after the file is written, because writing the file would
				// overwrite the last-write time.
				SetCreatedAndModifiedDates(note, targetFilePath);
			}), "Saving " + Path.GetFileName(targetFilePath));

			ChildTasks.Push(childTask);
			childTask.StartAndWait(true);

			CancelToken.ThrowIfCancellationRequested();
		}

		private void ExportFolderAction()
		{
			CancelToken.ThrowIfCancellationRequested();

			var populateTask = new IETask(Folder.Populate, "Loading notes");
			ChildTasks.Push(populateTask);
			populateTask.StartAndWait(true);

			CancelToken.ThrowIfCancellationRequested();

			// The empty key makes Path.Combine return TargetDirectory itself, so a single folder's
			// notes go straight into the chosen directory.
			var notesByDirectory = new Dictionary<string, IEnumerable<Note>> { { "", Folder.Children } };
			var lockedNote = Folder.Children.FirstOrDefault(note => note.IsEncrypted);
			var allNotesLocked = Folder.Children.All(note => note.IsEncrypted);
			PerformFoldersExport(notesByDirectory, lockedNote, allNotesLocked);
		}

		private void ExportAccountsAction()
		{
			CancelToken.ThrowIfCancellationRequested();

			var notesByDirectory = new Dictionary<string, IEnumerable<Note>>();
			var populateAccountsTask = new IETask(() =>
			{
				Accounts.ForEach(a =>
				{
					// Every folder of every account is populated inside one child task before any
					// file is written.
					a.Children.ForEach(f => f.Populate());
				});
			}, "Loading notes");
			ChildTasks.Push(populateAccountsTask);
			populateAccountsTask.StartAndWait(true);

			CancelToken.ThrowIfCancellationRequested();

			var allLocked = true;
			Note lockedNote = null;
			foreach (var account in Accounts)
			{
				foreach (var folder in account.Children)
				{
					// All and Trash folders are skipped, so their notes get no directory of their
					// own.
					if (folder.FolderType == NoteFolder.Type.All ||
						folder.FolderType == NoteFolder.Type.Trash)
						continue;

					// An account "Home" with folder "Work" maps to "Home\Work"; a later folder
					// with the same pair of names replaces the earlier dictionary entry.
					var directoryPath = Path.Combine(account.DisplayName, folder.DisplayName);
					notesByDirectory[directoryPath] = folder.Children;
					// All returns true for a folder with no notes, so empty folders leave
					// allLocked unchanged.
					allLocked &= folder.Children.All(note => note.IsEncrypted);
					lockedNote = lockedNote ?? folder.Children.FirstOrDefault(note => note.IsEncrypted);
				}
			}

			PerformFoldersExport(notesByDirectory, lockedNote, allLocked);
		}

		private void PerformFoldersExport(Dictionary<string, IEnumerable<Note>> notesByDirectory, Note lockedNote, bool allNotesLocked)
		{
			// An empty dictionary, such as when every folder was skipped, returns before any
			// prompt or directory is created.
			if (notesByDirectory.Count == 0)
				return;

			var skipLockedNotes = false;
			// One prompt covers the whole export, and it is shown only when a locked note exists
			// and has no valid key yet.
			if (lockedNote != null && !lockedNote.Decryptor.HasValidKey)
			{
				var promptTask = PromptForPasswordForNoteExport((IOS9Note) lockedNote, allNotesLocked);
				// Blocks this background task until the dialog's verification task completes.
				promptTask.Wait();

				if (promptTask.Result == PasswordEntryDialog.Result.CancelExport)
				{
					// Stop exporting if the user exits the dialog
					return;
				}

				// Decide whether or not to skip exporting locked notes
				if (promptTask.Result == PasswordEntryDialog.Result.ExportNonLocked) skipLockedNotes = true;
			}

			foreach (var directory in notesByDirectory.Keys)
			{
				var notes = notesByDirectory[directory];

				// When the user chose to export only unlocked notes, a folder holding only locked
				// notes gets no directory.
				if (skipLockedNotes && notes.All(note => note.IsEncrypted))
				{
					// Skip exporting folders entirely, if nothing will be exported
					continue;
				}

				// Create directory
				var folderPath = Path.Combine(TargetDirectory, directory);
				if (!Directory.Exists(folderPath))
					Directory.CreateDirectory(folderPath);

				// Export notes in directory
				foreach (var note in notes)
				{
					if (skipLockedNotes && note.IsEncrypted)
						continue;

					// IncrementFilePathIfNeeded picks a new name when two notes share a sanitized
					// title, so one note does not overwrite another.
					var fileName = Ext.SanitizeFilename(note.TitleForExport) + FileExtension(ExportType);
					var initialPath = Path.Combine(folderPath, fileName);
					var targetPath = Ext.IncrementFilePathIfNeeded(initialPath);
					// Locked notes not skipped here still reach ExportNoteAction; any without a
					// valid key fault their own child task there.
					ExportNoteAction(note, targetPath);
				}
			}
		}

		private static void ExportNoteToTxt(Note note, string filePath)
		{
			var text = note.BuildNoteText();
			File.WriteAllText(filePath, text);
		}

		private static string WriteNoteToXps(Note note)
		{
			// The XPS file goes to the notes temp folder under a GUID name, so parallel exports do
			// not collide.
			var xpsFilePath = Path.Combine(IENotesDatabase.NotesTempFolder, Guid.NewGuid().ToString());
			var doc = new XpsDocument(xpsFilePath, FileAccess.Write);
			var writer = XpsDocument.CreateXpsDocumentWriter(doc);
			var flowDocument = note.BuildNoteContent();
			var paginator = ((IDocumentPaginatorSource) flowDocument).DocumentPaginator;
			// At 96 units per inch, 816 by 1056 is an 8.5 by 11 inch page; padding leaves 200
			// units at the sides and 60 at the top and bottom.
			paginator.PageSize = new System.Windows.Size(816, 1056);
			flowDocument.PagePadding = new System.Windows.Thickness(200, 60, 200, 60);
			writer.Write(paginator);
			// Closing the package and removing it from PackageStore finishes the XPS file before
			// the converter reads it.
			PackageStore.GetPackage(doc.Uri).Close();
			PackageStore.RemovePackage(doc.Uri);

			// Flush all previous rendering jobs from the dispatcher queue!
			// This ensures any images are freed from memory
			Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.SystemIdle, new DispatcherOperationCallback(delegate
			{
				return null;
			}), null);

			return xpsFilePath;
		}

		private static void ExportNoteToPdf(Note note, string filePath)
		{
			var xpsFilePath = WriteNoteToXps(note);
			// Converts the temporary XPS file to PDF at the target path. A failed delete of the
			// temporary file is ignored so the export still succeeds, and the converter's image
			// cache is cleared after every note.
			XpsConverter.Convert(xpsFilePath, filePath, 0, IENotesDatabase.NotesTempFolder);
			try
			{
				File.Delete(xpsFilePath);
			}
			catch
			{
				// ignored
			}

			XpsConverter.ClearImageCache();
		}

		/// <summary>
		/// Counts the notes to export; with skipLocked true, a folder of three notes with one
		/// encrypted counts two.
		/// </summary>
		private int GetCountForFoldersExport(Dictionary<string, IEnumerable<Note>> notesByDir, bool skipLocked)
		{
			return !skipLocked ? 
				notesByDir.Sum(p => p.Value.Count()) : 
				notesByDir.Sum(p => p.Value.Count(note => !note.IsEncrypted));
		}

		private Task<PasswordEntryDialog.Result> PromptForPasswordForNoteExport(IOS9Note note, bool allLocked)
		{
			PasswordEntryDialog passwordDialog = null;
			// The dialog must be built on the main window's dispatcher because this runs on the
			// background task; Invoke is synchronous, so passwordDialog is set before the return
			// line reads it.
			IEMainWindow.ActiveWindow.Dispatcher.Invoke((System.Action) (() =>
			{
				passwordDialog = new PasswordEntryDialog(note, allLocked);
				IEMainWindow.ActiveWindow.MDDialog = passwordDialog;
			}));
			return passwordDialog.PasswordVerificationTask;
		}

		private void SetCreatedAndModifiedDates(Note note, string exportPath)
		{
			try
			{
				// DateTime.MinValue is treated as an unknown date and leaves the file's own
				// timestamp in place.
				if (note.DateCreated != DateTime.MinValue)
				{
					File.SetCreationTimeUtc(exportPath, note.DateCreated);
				}

				if (note.DateModified != DateTime.MinValue)
				{
					File.SetLastWriteTimeUtc(exportPath, note.DateModified);
				}
			}
			catch
			{
				// ignored
			}
		}
	}
}
