/*
 * Exports chats, selected messages or attachments to TXT, CSV or PDF files or to copied attachment
 * files, as a background user-action task with progress and cancellation. The static entry points
 * check registration and ask for a file or folder through a Windows Forms dialog. Each then builds
 * a private instance with one of Chats, MessageParts, Attachments or Attachment set, plus the
 * export type and target, and starts it. The task runs StartAction, which sends each unit of work
 * to a child IETask that is pushed onto ChildTasks and awaited in turn, sharing CancelToken and
 * the progress fields. Continuations set in the constructor report failed children, reveal the
 * output and show a completion snack. PDF export lays out one page at a time as XPS on an STA
 * thread, converts each page to a temporary PDF and joins them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using EnsureThat;
using iExplorer.Database_Parsing.Backups.SMS;
using iExplorer.Main_Window.Special_Views.Backup.SMS;
using iExplorer.Utilities;
using MPUtilities = iExplorer.Utilities.MPUtilities;
using System.Text;
using System.Collections.Concurrent;
using iExplorer.SUtilities;
using System.Windows.Forms;
using System.ComponentModel;
using PdfSharp.Xps;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using iExplorer.Utilities.Alert;

namespace iExplorer.Tasks.Messages
{
    public class UserActionExportMessages : UserActionTask
    {
        /// <summary>
        /// The text depends only on Task.IsCanceled, so a task that faulted or had failing children
        /// still reports "Message export complete".
        /// </summary>
        public override String CompletionSnack
        {
            get
            {
                if (!Task.IsCanceled)
                {
                    return "Message export complete";
                }
                else
                {
                    return "Message export cancelled";
                }
            }

        }
        public override String Description
        {
            get { return "Exporting Messages: "; }
        }

        #region Properties

        /// <summary>
        /// Each input property has a private setter and raises a change notification only when the
        /// new value differs. For the lists, Object.Equals is reference equality. StartAction
        /// treats any non-null input as a job to run.
        /// </summary>
        List<Chat> chats;
        public List<Chat> Chats
        {
            get { return chats; }
            private set
            {
                if (Object.Equals(chats, value)) return;
                chats = value;
                OnPropertyChanged(nameof(Chats));
            }
        }

        List<MessagePart> messageParts;
        public List<MessagePart> MessageParts
        {
            get { return messageParts; }
            private set
            {
                if (Object.Equals(messageParts, value)) return;
                messageParts = value;
                OnPropertyChanged(nameof(MessageParts));
            }
        }

        List<Attachment> attachments;
        public List<Attachment> Attachments
        {
            get { return attachments; }
            private set
            {
                if (Object.Equals(attachments, value)) return;
                attachments = value;
                OnPropertyChanged(nameof(Attachments));
            }
        }

        Attachment attachment;
        public Attachment Attachment
        {
            get { return attachment; }
            private set
            {
                if (Object.Equals(attachment, value)) return;
                attachment = value;
                OnPropertyChanged(nameof(Attachment));
            }
        }

        MessageExportType exportType;
        public MessageExportType ExportType
        {
            get { return exportType; }
            private set
            {
                if (exportType == value) return;
                exportType = value;
                OnPropertyChanged(nameof(ExportType));
            }
        }

        /// <summary>
        /// Single-file exports (message parts, one attachment) use TargetFilePath; chat and
        /// attachment-list exports use TargetDirectory. The reveal continuation shows
        /// TargetFilePath when it is set, otherwise TargetDirectory.
        /// </summary>
        string targetFilePath;
        public string TargetFilePath
        {
            get { return targetFilePath; }
            private set
            {
                if (String.Equals(targetFilePath, value)) return;
                targetFilePath = value;
                OnPropertyChanged(nameof(TargetFilePath));
            }
        }

        string targetDirectory;
        public string TargetDirectory
        {
            get { return targetDirectory; }
            private set
            {
                if (String.Equals(targetDirectory, value)) return;
                targetDirectory = value;
                OnPropertyChanged(nameof(TargetDirectory));
            }
        }

        /// <summary>
        /// Progress is finite because the attachment, PDF and text loops set ProgressMax and then
        /// advance ProgressValue.
        /// </summary>
        public override bool HasFiniteProgress { get => true; }

        #endregion

        /// <summary>
        /// Expects a non-empty list, because the output name comes from the participants of the
        /// first part's parent chat.
        /// </summary>
        public static void ExportMessages(List<MessagePart> messageParts, MessageExportType exportType)
        {
            if (RegistrationManager.AssertRegistrationRequired(false, "Messages Export")) return;

            // For the attachments type, the attachments of the given parts go to a folder named
            // after the chat, using the folder flow instead of a save dialog.
            if (exportType == MessageExportType.attachments)
            {
                // export multiple
                var dirName = messageParts.FirstOrDefault().MessageItem.Parent.ParticipantsString.SanitizeFilename();
                ExportAttachments(messageParts.Select(x => x.Attachment).Compact().ToList(), dirName);
                return;
            }

            var fileName = messageParts.FirstOrDefault().MessageItem.Parent.ParticipantsString.SanitizeFilename();
            fileName = fileName.IncrementFilePathIfNeeded();
            // The sanitized participants become the suggested name; for example, "Ann" with pdf
            // gives "Chat with Ann.pdf".
            fileName = $"Chat with {fileName}" + FileExtension(exportType);

            // save dialog
            var saveDialog = new System.Windows.Forms.SaveFileDialog()
            {
                Title = "Save As",
                Filter = FileDialogFilter(exportType),
                FileName = fileName,
            };
            if (saveDialog.ShowDialog() != DialogResult.OK) return;
            // Stops when the helper returns false. ExportMessagesToPDF throws if a file already
            // exists at the target, so any existing file has to be gone before the task starts.
            if (!MPUtilities.DeleteFileForOverwriteOrAlert(saveDialog.FileName)) return;

            // export
            new UserActionExportMessages {
                MessageParts = messageParts,
                ExportType = exportType,
                TargetFilePath = saveDialog.FileName,
            }.Start();
        }

        /// <summary>
        /// Only a folder is asked for, because ExportChatsAction names each chat's file or folder
        /// from its participants.
        /// </summary>
        public static void ExportChats(List<Chat> chats, MessageExportType exportType)
        {
            if (RegistrationManager.AssertRegistrationRequired(false, "Messages Export")) return;

            // select destination dir
            var folderBrowserDialogue = new FolderBrowserDialog { Description = @"Select destination directory" };
            if (folderBrowserDialogue.ShowDialog() != DialogResult.OK) return;

            // export
            new UserActionExportMessages {
                ExportType = exportType,
                Chats = chats,
                TargetDirectory = folderBrowserDialogue.SelectedPath,
            }.Start();
        }

        /// <summary>
        /// The attachments go into a subfolder of the chosen folder; for example, subdirName "Ann"
        /// gives "&lt;chosen&gt;\Chat Attachments - Ann". A null subdirName leaves the name ending
        /// in "- ". ExportAttachmentAction creates the folder when it copies.
        /// </summary>
        public static void ExportAttachments(List<Attachment> attachments, string subdirName = null)
        {
            if (RegistrationManager.AssertRegistrationRequired(false, "Message Attachment Export")) return;

            // select destination dir
            var folderBrowserDialog = new FolderBrowserDialog { Description = @"Select destination directory" };
            if (folderBrowserDialog.ShowDialog() != DialogResult.OK) return;

            // export
            new UserActionExportMessages {
                ExportType = MessageExportType.attachments,
                Attachments = attachments,
                TargetDirectory = System.IO.Path.Combine(folderBrowserDialog.SelectedPath, $"Chat Attachments - {subdirName}"),
            }.Start();
        }

        public static void ExportAttachment(Attachment attachment)
        {
            if (RegistrationManager.AssertRegistrationRequired(false, "Message Attachment Export")) return;
            if (attachment == null) return;

            // save dialog
            var filename = attachment.Filename ?? "Attachment";
            // The extension drives the dialog filter: "IMG.JPEG" gives ".jpeg", mapped to ".jpg",
            // and the filter "JPG Files|*.jpg". A name with no extension gives the filter "
            // Files|*".
            var ext = System.IO.Path.GetExtension(filename).ToLower();
            if (ext == ".jpeg") ext = ".jpg";
            var saveDialog = new SaveFileDialog
            {
                Title = "Save As",
                FileName = System.IO.Path.GetFileName(filename),
                Filter = $"{ext.TrimStart('.').ToUpper()} Files|*{ext}"
            };
            if (saveDialog.ShowDialog() != DialogResult.OK) return;
            if (!MPUtilities.DeleteFileForOverwriteOrAlert(saveDialog.FileName)) return;

            // export
            new UserActionExportMessages
            {
                Attachment = attachment,
                ExportType = MessageExportType.attachments,
                TargetFilePath = saveDialog.FileName
            }.Start();
        }

        /// <summary>
        /// The task is created here but not started; the static entry points call Start after
        /// setting the inputs. The first continuation stays silent if any child was cancelled.
        /// Otherwise it lists the first exception message of each faulted child in one alert.
        /// Output is revealed only when the main task ran to completion. The snack is shown in
        /// every case.
        /// </summary>
        private UserActionExportMessages() : base(null)
        {
            Task = new Task(StartAction);
            Task.ContinueWith(t2 =>
            {
                if (ChildTasks.Any(x => x.Task.IsCanceled)) return; // cancelation
                if (ChildTasks.Any(x => x.Task.IsFaulted))
                {
                    var intro = "Export completed with the following errors: \r\n\r\n";
                    var body = ChildTasks.Where(x => x.Task.IsFaulted).Select(x => x.Task.Exception.Messages().First()).Join("\r\n\r\n");
                    Alert.Show("Message Export Complete", intro + body);
                }
            }, TaskContinuationOptions.NotOnCanceled);

            Task.ContinueWith(t2 =>
            {
                MPUtilities.RevealInExplorer(TargetFilePath ?? TargetDirectory);
            }, TaskContinuationOptions.OnlyOnRanToCompletion);

            Task.ContinueWith(t2 =>
           {
               ShowCompletionSnack();
           }); // show snackbar when finished
        }

        /// <summary>
        /// The branches are checked in order, but each entry point sets only one input, so only one
        /// branch runs. For a single attachment the chosen path is split so that the file name from
        /// the dialog replaces the attachment's display name.
        /// </summary>
        void StartAction()
        {
            if (Chats != null)
            {
                ExportChatsAction(Chats, TargetDirectory);
            }

            if (MessageParts != null)
            {
                ExportMessagesAction(TargetFilePath, messageParts: MessageParts);
            }

            if (Attachments != null)
            {
                ExportAttachmentsAction(Attachments, TargetDirectory);
            }

            if (Attachment != null)
            {
                ExportAttachmentAction(Attachment, System.IO.Path.GetDirectoryName(TargetFilePath), System.IO.Path.GetFileName(TargetFilePath));
            }
        }

        /// <summary>
        /// Only the text, CSV and PDF types have an extension; attachments and images throw
        /// ArgumentOutOfRangeException.
        /// </summary>
        public static string FileExtension(MessageExportType exportType)
        {
            switch (exportType)
            {
                case MessageExportType.txt:
                    return ".txt";
                case MessageExportType.csv:
                    return ".csv";
                case MessageExportType.pdf:
                    return ".pdf";
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        public static string FileDialogFilter(MessageExportType exportType)
        {
            switch (exportType)
            {
                case MessageExportType.txt:
                    return "TXT Files|*.txt";
                case MessageExportType.csv:
                    return "CSV Files|*.csv";
                case MessageExportType.pdf:
                    return "PDF Files|*.pdf";
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Matching is exact and case-sensitive: "pdf" maps to pdf, but "PDF" or any unknown string
        /// throws ArgumentOutOfRangeException.
        /// </summary>
        public static MessageExportType MessageExportTypeWithString(string str)
        {
            switch (str)
            {
                case "txt":
                    return MessageExportType.txt;
                case "csv":
                    return MessageExportType.csv;
                case "pdf":
                    return MessageExportType.pdf;
                case "attachments" :
                    return MessageExportType.attachments;
                case "images":
                    return MessageExportType.images;

                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Each chat gets its own output, named from its sanitized participants. Attachments go
        /// into a per-chat folder, and conversations into "&lt;name&gt;&lt;ext&gt;" inside
        /// targetDirectory. Both paths are passed through IncrementFilePathIfNeeded.
        /// </summary>
        void ExportChatsAction(List<Chat> chats, string targetDirectory)
        {
            chats?.ForEach(x =>
            {
                var dirName = x.ParticipantsString.SanitizeFilename();
                if (ExportType == MessageExportType.attachments)
                {
                    var targetDir = Path.Combine(targetDirectory, dirName).IncrementFilePathIfNeeded();
                    var t = new IETask(() =>
                    {
                        // ExportAttachmentsAction resets ProgressMax for each chat, so the
                        // progress bar tracks only the chat currently being copied.
                        ExportAttachmentsAction(x.Attachments, targetDir);
                    }, "exporting " + System.IO.Path.GetFileName(targetDir)) {CancelToken = CancelToken };

                    ChildTasks.Push(t);
                    t.StartAndWait(true);
                    // Once the child has finished, a cancel request stops the ForEach before the
                    // next chat begins.
                    CancelToken.ThrowIfCancellationRequested();
                }
                else
                {
                    var filenameWithoutExtension = dirName;
                    var fileName = filenameWithoutExtension + FileExtension(ExportType);
                    ExportMessagesAction(Path.Combine(targetDirectory, fileName).IncrementFilePathIfNeeded(), x);
                }
            });
        }

        /// <summary>
        /// Takes either a chat or explicit parts; explicit parts win. The chat is only populated
        /// inside the child task, so loading errors fault that child and appear in the final alert.
        /// </summary>
        void ExportMessagesAction(string targetFilePath, Chat chat = null, List<MessagePart> messageParts = null)
        {
            CancelToken.ThrowIfCancellationRequested();
            var t = new IETask(() =>
            {
                if (chat != null)
                {
                    chat.Populate();
                    if (messageParts == null) messageParts = chat.MessageParts;
                }
                // A chat with no message parts, or an empty selection, faults this child with
                // "messages cannot be empty" instead of writing an empty file.
                if (messageParts == null || messageParts.Count <= 0) throw new Exception("messages cannot be empty");

                // export
                if (ExportType == MessageExportType.pdf)
                {
                    // The range text joins the first and last parts' LocalDateTime values in list
                    // order, for example "<first time> - <last time>".
                    var dateRangeString = messageParts.First().LocalDateTime + " - " + messageParts.Last().LocalDateTime;
                    // The chat header comes from the given chat or, for a selection, from the
                    // parent of its first part.
                    ExportMessagesToPDF(targetFilePath, messageParts, chat ?? messageParts?.FirstOrDefault()?.MessageItem.Parent, dateRangeString);
                }
                else if (ExportType.In(new[] { MessageExportType.csv, MessageExportType.txt }))
                {
                    ExportConversation(targetFilePath, messageParts);
                }
                else
                {
                    throw new Exception("invalid export action");
                }
            }, $"Exporting {System.IO.Path.GetFileName(targetFilePath)}") { CancelToken = CancelToken };

            ChildTasks.Push(t);
            t.StartAndWait(true);
        }

        /// <summary>
        /// ProgressValue is set before each copy, so with three attachments it moves 0, 1, 2
        /// against a maximum of 3. A null list sets the maximum to 0 and copies nothing.
        /// </summary>
        void ExportAttachmentsAction(List<Attachment> attachments, string targetDirectory)
        {
            ProgressMax = attachments?.Count ?? 0;
            int i = 0;
            attachments?.ForEach(x =>
            {
                CancelToken.ThrowIfCancellationRequested();
                ProgressValue = i++;

                ExportAttachmentAction(x, targetDirectory);
            });
        }

        /// <summary>
        /// An explicit targetFilename replaces the sanitized FSI display name. The final path can
        /// still be changed by IncrementFilePathIfNeeded.
        /// </summary>
        void ExportAttachmentAction(Attachment attachment, string targetDir, string targetFilename = null)
        {
            CancelToken.ThrowIfCancellationRequested();
            var t = new IETask(() =>
            {
                Directory.CreateDirectory(targetDir);
                // A missing FSI throws inside the child task, so that attachment is reported as a
                // failed child.
                EnsureArg.IsNotNull(attachment.FSI, "");

                var fileName = attachment.FSI.DisplayName.SanitizeFilename();
                var finalPath = Path.Combine(targetDir, targetFilename ?? fileName).IncrementFilePathIfNeeded();
                attachment.FSI.CopyFileToPath(finalPath, CancelToken);
            }, $"Exporting {attachment.FSI?.DisplayName}") { CancelToken = CancelToken };
            ChildTasks.Push(t);
            t.StartAndWait(true);
        }

        /// <summary>
        /// Refuses an existing file at filePath. Page PDFs are collected in pdfPaths in page order,
        /// and only the finalizing step writes filePath.
        /// </summary>
        void ExportMessagesToPDF(string filePath, List<MessagePart> messageParts, Chat chat, string dateRangeString)
        {
            if (File.Exists(filePath)) throw new IOException("file already exists at path");

            string xpsPath = "";
            var pdfPaths = new List<string>();
            int pageCount = 0;

            var paginator = new MessagesPaginator(messageParts);
            IEnumerable<MessagePart> msgPartsForPage = null;
            ProgressMax = messageParts.Count;
            // The loop ends when the paginator returns null (or fails). That last pass still creates a
            // "Writing page" child that does nothing.
            do
            {
                CancelToken.ThrowIfCancellationRequested();

                // create xps and pdf pages on an STA thread
                var task = StaTask.CreateNew(() => {
                    // create xps pages (a page that fails to lay out ends the export with its error;
                    // the last page kept would have been asked for again without end)
                    msgPartsForPage = null;
                    // The paginator is stateful. Each call returns the next page's parts, and null
                    // once the messages are used up, which ends the do-while through the shared
                    // msgPartsForPage.
                    msgPartsForPage = paginator.GetNextPage();
                    if (msgPartsForPage == null) return;
                    // Progress is the position of the page's first original part within the whole
                    // list. IndexOf gives -1 when that part is not found.
                    ProgressValue = messageParts.IndexOf(msgPartsForPage.FirstOrDefault()?.OriginialMessagePart);

                    xpsPath = MessagesXpsWriter.WriteOnePageXpsFile(msgPartsForPage, pageCount, chat, dateRangeString);

                    // import xps pages to pdf
                    var pdfPath = System.IO.Path.Combine(MPUtilities.TempDirectory, Guid.NewGuid().ToString());
                    // Each XPS page becomes its own PDF under a fresh GUID name in the temp
                    // directory. The XPS file is then deleted, ignoring errors.
                    XpsConverter.Convert(xpsPath, pdfPath, 0, MPUtilities.TempDirectory);
                    pdfPaths.Add(pdfPath);

                    try { File.Delete(xpsPath); } catch { } // clean up

                    // cleanup
                    try { XpsConverter.ClearImageCache(); } catch { }
                    // (PDFsharp 1.50 keeps no document caches: it has no PdfDocument.ClearCaches to call)
                    msgPartsForPage.Select(mp => mp.MessageItem).Distinct().ForEach(m => m.Cache.Clear());
                    GC.Collect();
                });
                // pageCount increases as each child is named, so the children are titled "Writing
                // page 1", "Writing page 2", and so on.
                var xpsStaTask = new IETask(task, $"Writing page {++pageCount}");
                ChildTasks.Push(xpsStaTask);
                xpsStaTask.StartAndWait(true);
            } while (msgPartsForPage != null);

            // concat pdfs
            IETask.StartNewAndWait($"Finalizing {Path.GetFileName(filePath)}", () => {
                // A cancel request before concatenation skips the join and the deletion of the
                // temporary page PDFs.
                CancelToken.ThrowIfCancellationRequested();

                // The page PDFs are joined into filePath in the order they were written, then
                // deleted, ignoring errors.
                IEBackupUtilities.ConcatenatePDFs(pdfPaths, filePath);
                // clean up
                pdfPaths.ForEach(f => {
                    try { File.Delete(f); } catch { }
                }); 
                GC.Collect();
            });
        }

        /// <summary>
        /// Writes one line per part using MessagePart.ExportString for the chosen type, after a
        /// header: From/To lines for TXT, or a column row for CSV.
        /// </summary>
        void ExportConversation(string filePath, List<MessagePart> selectedMessages)
        {
            var chat = selectedMessages.FirstOrDefault()?.MessageItem.Parent;
            if (selectedMessages == null) throw new Exception("no messages selected");
            if (!ExportType.In(new[] { MessageExportType.csv, MessageExportType.txt })) throw new ArgumentOutOfRangeException();
            ProgressMax = selectedMessages.Count;

            // File.CreateText creates the file or overwrites an existing one.
            using (StreamWriter outputFile = File.CreateText(filePath))
            {
                // headers
                if (ExportType == MessageExportType.txt)
                {
                    // The From line uses the first part sent by the device owner whose sender
                    // address is not "[Number Unknown]". If there is none, the line reads just
                    // "From: ".
                    var from = selectedMessages.FirstOrDefault(m => m.IsSelf && m.MessageItem.SenderAddress != "[Number Unknown]");
                    outputFile.WriteLine("From: " + from?.MessageItem.SenderAddress);
                    outputFile.WriteLine("To: " + chat.ParticipantsString);
                    outputFile.WriteLine();
                }
                else if (ExportType == MessageExportType.csv)
                {
                    outputFile.WriteLine(IEBackupUtilities.JoinValuesAsCSVRow("Name", "Address", "Time", "Message", "Attachment", "iMessage"));
                }

                // messages
                int i = 0;
                foreach (var messagePart in selectedMessages)
                {
                    // ProgressValue runs from 0 to Count-1 against ProgressMax = Count, one step
                    // per written line.
                    ProgressValue = i++;
                    outputFile.WriteLine(messagePart.ExportString(ExportType));
                }
            }
        }
    }
}
