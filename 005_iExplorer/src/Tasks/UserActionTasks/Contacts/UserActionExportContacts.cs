/*
 * Exports a selection of address-book contacts either as one CSV file or as vCard files in a
 * folder. ExportContacts checks registration and rejects an empty selection. A type-specific
 * helper then asks for a destination with a Windows Forms dialog and starts a new instance whose
 * private setters are filled by an object initializer. That instance's root task runs StartAction,
 * which sets the progress bounds and runs a single child IETask that writes the output, counting
 * one step per contact. Continuations on the root task report faulted child tasks in an alert,
 * reveal the output after success and always show the completion snack.
 */
using System;
using System.Collections.Generic;
using iExplorer.Database_Parsing.Backups.Address_Book;

using System.IO;
using System.Linq;
using System.Threading.Tasks;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;
using SharpRaven.Data;

namespace iExplorer.Tasks.UserActionTasks.Contacts
{
    public class UserActionExportContacts : UserActionTask
    {
        private List<ABPerson> _contacts;

        /// <summary>
        /// Set only by the static helpers. The setter compares with Equals, which for a List is
        /// reference equality, so assigning the same list again raises no change notification.
        /// </summary>
        public List<ABPerson> Contacts
        {
            get => _contacts;
            private set
            {
                if(Equals(_contacts, value)) return;
                _contacts = value;
                OnPropertyChanged(nameof(Contacts));
            }
        }

        private ContactExportType _exportType;

        public ContactExportType ExportType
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

        /// <summary>
        /// Used by the CSV path only. For vCard exports it stays null, which lets the reveal
        /// continuation fall back to TargetDirectory.
        /// </summary>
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

        private string _targetDirectory;

        /// <summary>
        /// Holds the folder the user picked until the vCard child task replaces it with the
        /// "Contacts Export" subfolder, so anything reading it afterwards sees the subfolder.
        /// </summary>
        public string TargetDirectory
        {
            get => _targetDirectory;
            private set
            {
                if(string.Equals(_targetDirectory, value, StringComparison.Ordinal)) return;
                _targetDirectory = value;
                OnPropertyChanged(nameof(TargetDirectory));
            }
        }

        /// <summary>
        /// Returns without doing anything when AssertRegistrationRequired returns true. A null or
        /// empty list shows a snack instead of a dialog, because the ?? 0 turns null into a count
        /// of 0. A type other than Csv or Vcard falls through the switch and nothing happens.
        /// </summary>
        public static void ExportContacts(List<ABPerson> contacts, ContactExportType exportType)
        {
            if(RegistrationManager.AssertRegistrationRequired(false, "Contacts Export")) return;
            if((contacts?.Count ?? 0) <= 0)
            {
                Snack.QueueMessage("Cannot export empty selection");
                return;
            }
            switch(exportType)
            {
                case ContactExportType.Csv:
                    ExportContactsToCsv(contacts);
                    break;
                case ContactExportType.Vcard:
                    ExportContactsToVCard(contacts);
                    break;
            }
        }

        private static void ExportContactsToCsv(List<ABPerson> contacts)
        {
            // The base name has no dot, so ChangeExtension appends the extension, suggesting
            // "iExplorer - Exported Contacts.csv".
            var fileName = Path.ChangeExtension("iExplorer - Exported Contacts", FileExtension(ContactExportType.Csv));
            var saveFileDialog1 = new System.Windows.Forms.SaveFileDialog
            {
                Title = @"Save As",
                Filter = FileDialogFilter(ContactExportType.Csv),
                FileName = fileName
            };

            var dialogResult = saveFileDialog1.ShowDialog();

            if(dialogResult != System.Windows.Forms.DialogResult.OK) return;
            // If DeleteFileForOverwriteOrAlert returns false for the chosen path, the export is
            // abandoned before any task object is created.
            if(!MPUtilities.DeleteFileForOverwriteOrAlert(saveFileDialog1.FileName)) return;
            // The object initializer is used because the setters are private. Start then runs the
            // root task built in the constructor.
            new UserActionExportContacts
            {
                Contacts = contacts,
                ExportType = ContactExportType.Csv,
                TargetFilePath = saveFileDialog1.FileName
            }.Start();
        }

        /// <summary>
        /// vCard output goes to a folder rather than a single file, so no overwrite check is made
        /// here. The child task creates its own subfolder inside the chosen folder.
        /// </summary>
        private static void ExportContactsToVCard(List<ABPerson> contacts)
        {
            var saveFolderDialog = new System.Windows.Forms.FolderBrowserDialog
            {
                Description = @"Select destination directory"
            };

            var dialogResult = saveFolderDialog.ShowDialog();

            if(dialogResult != System.Windows.Forms.DialogResult.OK) return;
            new UserActionExportContacts
            {
                Contacts = contacts,
                ExportType = ContactExportType.Vcard,
                TargetDirectory = saveFolderDialog.SelectedPath
            }.Start();
        }

        #region overrides

        /// <summary>
        /// All three continuations are attached directly to the root task rather than chained, so
        /// none of them waits for another.
        /// </summary>
        private UserActionExportContacts() : base(null)
        {
            Task = new Task(StartAction);
            // Stays silent if any child task was cancelled. Otherwise it lists the first exception
            // message of every faulted child, with blank lines between them.
            Task.ContinueWith(t2 =>
            {
                if(ChildTasks.Any(x => x.Task.IsCanceled)) return;
                if(ChildTasks.Any(x => x.Task.IsFaulted))
                {
                    var front = "Export completed with the following errors: \r\n\r\n";
                    var back = ChildTasks.Where(x => x.Task.IsFaulted)
                        .Select(x => x.Task.Exception.Messages().First()).Join("\r\n\r\n");
                    Alert.Show("Contacts Export Complete", front + back);
                }
            }, TaskContinuationOptions.NotOnCanceled);
            Task.ContinueWith(t =>
            {
                // Runs only when the root task ran to completion. For vCard exports TargetFilePath
                // is null, so the subfolder set by the child task is opened.
                MPUtilities.RevealInExplorer(TargetFilePath ?? TargetDirectory);
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
            Task.ContinueWith(t => { ShowCompletionSnack(); });
        }

        /// <summary>
        /// Chooses the text from the root task's own cancelled state.
        /// </summary>
        public override string CompletionSnack => Task.IsCanceled ? "Contacts export cancelled" : "Contacts export complete";

        public override string Description => "Exporting Contacts: ";
        public override bool HasFiniteProgress => true;

        #endregion

        #region task chain

        /// <summary>
        /// ProgressMax equals the contact count, so progress reaches its maximum once every contact
        /// has been visited. The cancellation checks before and after the export stop the run at
        /// either edge. Contacts is non-null here because the entry point rejects empty selections.
        /// </summary>
        private void StartAction()
        {
            CancelToken.ThrowIfCancellationRequested();
            ProgressValue = 0;
            ProgressMax = Contacts.Count;

            switch(ExportType)
            {
                case ContactExportType.Csv:
                    ExportToCsvAction();
                    break;
                case ContactExportType.Vcard:
                    ExportToVCardAction();
                    break;
            }
            CancelToken.ThrowIfCancellationRequested();
        }

        private void ExportToVCardAction()
        {
            var CSVTask = new IETask(() =>
            {
                // The path is reassigned inside the child task, so the subfolder is created under
                // the user's choice: picking D:\Out writes into D:\Out\Contacts Export.
                TargetDirectory = Path.Combine(TargetDirectory, "Contacts Export");
                Directory.CreateDirectory(TargetDirectory);
                foreach(var contact in Contacts)
                {
                    CancelToken.ThrowIfCancellationRequested();
                    // A contact that fails to export is reported to the bug tracker and skipped,
                    // so one bad record does not stop the loop. Progress still advances for that
                    // contact.
                    try
                    {
                        contact.ExportVCardToDirectory(TargetDirectory);
                    }
                    catch(Exception e)
                    {
                        BugTracker.CaptureException(e, ErrorLevel.Error);
                    }

                    ProgressValue++;
                }
            }, "Exporting Contacts");

            // The task is pushed before starting so the error continuation can find it in
            // ChildTasks. StartAndWait keeps StartAction from returning until every file has been
            // written.
            ChildTasks.Push(CSVTask);
            CSVTask.StartAndWait();
        }

        private void ExportToCsvAction()
        {
            var csvTask = new IETask(() =>
            {
                // File.CreateText creates or truncates the file as UTF-8. The using block closes
                // it even when a cancellation check throws partway through the loop.
                using(StreamWriter file = File.CreateText(TargetFilePath))
                {
                    file.WriteLine(CSVContactRecord.HeaderString);
                    foreach(var contact in Contacts)

                    {
                        CancelToken.ThrowIfCancellationRequested();
                        // A row that throws while being built is reported and left out, so the
                        // file can hold fewer rows than ProgressMax counted.
                        try
                        {
                            file.WriteLine(contact.CSVExportString);
                        }
                        catch(Exception e)
                        {
                            BugTracker.CaptureException(e, ErrorLevel.Error);
                        }

                        ProgressValue++;
                    }
                }
            }, $@"Saving {Path.GetFileName(TargetFilePath)}");

            ChildTasks.Push(csvTask);
            csvTask.StartAndWait();
        }

        #endregion

        #region statics

        /// <summary>
        /// Maps each export type to the extension used for the suggested file name. Any other value
        /// throws ArgumentOutOfRangeException.
        /// </summary>
        public static string FileExtension(ContactExportType exportType)
        {
            switch(exportType)
            {
                case ContactExportType.Csv:
                    return ".csv";
                case ContactExportType.Vcard:
                    return ".vcd";
            }
            throw new ArgumentOutOfRangeException();
        }

        /// <summary>
        /// Returns a Windows Forms filter in description|pattern form for the save dialog.
        /// </summary>
        public static string FileDialogFilter(ContactExportType exportType)
        {
            switch(exportType)
            {
                case ContactExportType.Csv:
                    return "CSV Files|*.csv";
                case ContactExportType.Vcard:
                    return "vCard Files|*.vcd";
            }
            throw new ArgumentOutOfRangeException();
        }

        /// <summary>
        /// Parses a type name case-insensitively through ToLower, so "CSV" and "csv" both give Csv.
        /// Unknown text throws ArgumentOutOfRangeException, and a null string throws from ToLower.
        /// </summary>
        public static ContactExportType ContactExportTypeWithString(string str)
        {
            switch(str.ToLower())
            {
                case "csv":
                    return ContactExportType.Csv;
                case "vcd":
                    return ContactExportType.Vcard;
            }
            throw new ArgumentOutOfRangeException();
        }

        #endregion
    }
}
