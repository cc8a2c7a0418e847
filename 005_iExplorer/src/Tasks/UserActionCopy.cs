/*
 * Copies one or more file-system items into a destination directory and reports the outcome to the
 * user. The constructor resolves the destination from a given item, a local path, or a save or
 * folder dialog, then wraps StartAction in a Task that is not started here, with a continuation
 * for the end of the transfer. StartAction copies a lone file straight through
 * CopyFileNodeIntoChildren; otherwise it feeds each source to CopySrcFSI. CopySrcFSI recurses into
 * folders and pushes one child task per folder or file onto ChildTasks. FileExistsAction and
 * DirectoryExistsAction are shared state that the prompts can change mid-transfer, so one answer
 * applies to every later item.
 */
using System;
using System.ComponentModel;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Threading;
using iExplorer.Actions;
using iExplorer.Lib;
using iExplorer.Utilities;
using SharpRaven.Data;

namespace iExplorer.Tasks
{
    using Utilities.Alert;

    /// <summary>
    /// This task copies a file or directory (singular) to a target directory.
    /// </summary>
    public class UserActionCopy : UserActionTask
    {
        /// <summary>
        /// Conflict policy for files. ShowFileExistsPrompt may overwrite it during the transfer,
        /// and every later file copy reads the new value.
        /// </summary>
        FileExistsBehavior fileExistsAction;
        DirectoryExistsBehavior directoryExistsAction;
        List<FileSystemItem> sourceFSIs;
        FileSystemItem targetParentFSI;
        string targetFilename;
        /// <summary>
        /// The item whose file copy is running. Description shows its name.
        /// </summary>
        private FileSystemItem activeTransfer;

        public FileExistsBehavior FileExistsAction
        {
            get { return this.fileExistsAction; }
            set
            {
                if (this.fileExistsAction == value)
                    return;

                this.fileExistsAction = value;
                this.OnPropertyChanged("FileExistsAction");
            }
        }

        public DirectoryExistsBehavior DirectoryExistsAction
        {
            get { return directoryExistsAction; }
            set
            {
                if (directoryExistsAction == value)
                    return;

                directoryExistsAction = value;
                OnPropertyChanged("DirectoryExistsAction");
            }
        }

        /// <summary>
        /// The list passed as srcArray is stored as it is, and StartAction adds SrcFSI to that same
        /// list.
        /// </summary>
        private List<FileSystemItem> SourceFSIs
        {
            get { return this.sourceFSIs; }
            set
            {
                if (Equals(this.sourceFSIs, value))
                    return;

                this.sourceFSIs = value;
                this.OnPropertyChanged("SourceFSIs");
            }
        }

        private FileSystemItem TargetParentFSI
        {
            get { return this.targetParentFSI; }
            set
            {
                if (Equals(this.targetParentFSI, value))
                    return;

                this.targetParentFSI = value;
                // Description reads TargetParentFSI.DisplayName, so it is re-raised whenever the
                // target changes.
                this.OnPropertyChanged("Description");
                this.OnPropertyChanged("TargetParentFSI");
            }
        }

        public string TargetFilename
        {
            get { return this.targetFilename; }
            private set
            {
                if (string.Equals(this.targetFilename, value))
                    return;

                this.targetFilename = value;
                this.OnPropertyChanged("TargetFilename");
            }
        }

        public override string Description
        {
            // Before the first file copy starts, ActiveTransfer is null. A target named "Photos"
            // then gives "Copying files to Photos...", and once "a.jpg" is active it gives
            // "Copying a.jpg to Photos...".
            get { return "Copying " + (this.ActiveTransfer?.DisplayName ?? "files") + " to " + this.TargetParentFSI.DisplayName + "..."; }
        }

        public FileSystemItem ActiveTransfer
        {
            get { return this.activeTransfer; }
            set
            {
                if (Equals(this.activeTransfer, value))
                    return;

                this.activeTransfer = value;
                this.OnPropertyChanged("Description");
                this.OnPropertyChanged("ActiveTransfer");
            }
        }

        /// <summary>
        /// Full paths of the top-level items produced by the copy. The continuation reveals them in
        /// Explorer when the target is a local path.
        /// </summary>
        public List<string> DestinationPaths { get; } = new List<string>();

        public override string CompletionSnack
        {
            get { return "File transfer complete"; }
        }

        /// <summary>
        /// When srcFSI is given, targetLocalPath is read as a full file path that includes the new
        /// name. nestDirectoryName is used only after the folder browser dialog.
        /// </summary>
        public UserActionCopy(
            FileSystemItem srcFSI = null,
            List<FileSystemItem> srcArray = null,
            FileSystemItem targetParentFSI = null,
            string targetLocalPath = null,
            string nestDirectoryName = null)
            : base(null)
        {
            SrcFSI = srcFSI;
            SourceFSIs = srcArray;
            // Set first, so that every early return below leaves a task that is already complete
            // and copies nothing.
            Task = global::System.Threading.Tasks.Task.CompletedTask;

            // For a single source the path is split: "C:\Out\b.jpg" gives TargetFilename "b.jpg"
            // and the directory "C:\Out".
            if (SrcFSI != null && targetLocalPath != null)
            {
                TargetFilename = Path.GetFileName(targetLocalPath);
                targetLocalPath = Path.GetDirectoryName(targetLocalPath);
            }

            // A local path, when given, replaces the targetParentFSI argument.
            if (targetLocalPath != null)
            {
                if (!Directory.Exists(targetLocalPath))
                {
                    Snack.QueueMessage("Directory not found: '" + targetLocalPath + "'");
                    BugTracker.CaptureMessage("Directory not found", ErrorLevel.Warning, new { targetLocalPath, CodeSender = "UserActionCopy" });
                    return;
                }
                else
                {
                    targetParentFSI = new IELocalFSI(null, targetLocalPath, true);
                }
            }

            this.TargetParentFSI = targetParentFSI;

            // With no destination the user is asked: a Save dialog for a single source, otherwise
            // a folder browser.
            if (TargetParentFSI == null)
            {
                if (SrcFSI != null)
                {
                    // SaveFileDialog asks about overwriting an existing file by default, so a name
                    // chosen here is copied with replace.
                    this.FileExistsAction = FileExistsBehavior.replace;
                    var srcExtension = Path.GetExtension(SrcFSI.FileNameForDragging);
                    // An extension of ".jpg" gives the filter "JPG Files|*.jpg". A name with no
                    // extension gives a null filter.
                    var saveDialogFilter = string.IsNullOrWhiteSpace(srcExtension) ? null :
                        $"{srcExtension.TrimStart('.').ToUpper()} Files|*{srcExtension}";
                    var sfd = new System.Windows.Forms.SaveFileDialog
                    {
                        Title = "Save As",
                        Filter = saveDialogFilter,
                        FileName = SrcFSI.FileNameForDragging
                    };

                    var dr = System.Windows.Forms.DialogResult.None;
                    Invoker.Run(()=>
                    {
                        dr = sfd.ShowDialog();
                    });

                    // dr stays None, and the constructor returns, unless the lambda has set it to
                    // OK by the time Invoker.Run returns.
                    if (dr != System.Windows.Forms.DialogResult.OK)
                        return;

                    if (!Directory.Exists(Path.GetDirectoryName(sfd.FileName)))
                    {
                        Snack.QueueMessage("Directory not found: '"+Path.GetDirectoryName(sfd.FileName)+"'");
                        BugTracker.CaptureMessage("Directory not found (2)", ErrorLevel.Warning, new { targetLocalPath = sfd.FileName, CodeSender = "UserActionCopy" });
                        return;
                    }
                    this.TargetParentFSI = new IELocalFSI(null, Path.GetDirectoryName(sfd.FileName), true);
                    this.TargetFilename = Path.GetFileName(sfd.FileName);
                }
                else
                {
                    var fbd = new System.Windows.Forms.FolderBrowserDialog { Description = "Select destination directory" };
                    var dr = System.Windows.Forms.DialogResult.None;
                    Invoker.Run(()=>
                    {
                        dr = fbd.ShowDialog();
                    });
                    if (dr != System.Windows.Forms.DialogResult.OK)
                        return;

                    targetLocalPath = nestDirectoryName != null ?
                        fbd.SelectedPath.PathCombine(nestDirectoryName) :
                        fbd.SelectedPath;

                    // Creates the nested folder when it is missing. The check after it catches a
                    // path that still does not exist.
                    Directory.CreateDirectory(targetLocalPath);
                    if (!Directory.Exists(targetLocalPath))
                    {
                        Snack.QueueMessage("Directory not found: '" + targetLocalPath + "'");
                        BugTracker.CaptureMessage("Directory not found (3)", ErrorLevel.Warning, new { targetLocalPath, CodeSender = "UserActionCopy" });
                        return;
                    }
                    this.TargetParentFSI = new IELocalFSI(null, targetLocalPath, true);
                }
            }

            // A fresh task replaces the completed one only when a destination was resolved.
            this.Task = new global::System.Threading.Tasks.Task(StartAction);
            // ContinueWith with no options runs on success, fault and cancellation alike, so the
            // completion snack also appears after a failure.
            this.Task.ContinueWith(t2 =>
            {
                ShowCompletionSnack();

                // Only a RegistrationRequiredException that is the first inner exception of the
                // task's AggregateException opens the registration dialog.
                if (t2.Exception?.InnerException?.GetType() == typeof(RegistrationRequiredException))
                {
                    t2.Exception.Messages().ForEach(x => Snack.QueueMessage(x));
                    var ex = t2.Exception.InnerException as RegistrationRequiredException;
                    if (ex != null)
                        IERegisterWindowDialog.Show(ex.ShowRegistrationCountDown, "Media File Transfer", $"Transfer aborted: {ex.Message}");
                }

                // Each faulted child task adds the first message of its exception, and the
                // messages are separated by blank lines.
                if (this.ChildTasks.Any(x => x.Task.IsFaulted))
                {
                    var errorMsg = "The file transfer completed with the following errors: \r\n\r\n";
                    var allErrors = ChildTasks.Where(x => x.Task.IsFaulted).Select(x => x.Task.Exception.Messages().First()).Join("\r\n\r\n");

                    Alert.Show("Transfer Complete", errorMsg + allErrors);
                }

                // Only local destinations are revealed, because Explorer can show only those.
                if (DestinationPaths?.Count > 0 && this.TargetParentFSI.FSIType == FSItemType.LocalPath)
                {
                    MPUtilities.RevealInExplorer(DestinationPaths);
                }
            });
        }

        /// <summary>
        /// Numbers always restart from the original name. If "a.jpg" and "a 1.jpg" exist, the loop
        /// returns "a 2.jpg". A name with no conflict comes back unchanged.
        /// </summary>
        private string IncrementFilenameNameIfNeeded(string filename, FileSystemItem targetFSI)
        {
            var rtn = filename;
            var i = 0;
            while(targetFSI.ContainsChildNamed(rtn))
            {
                rtn = $"{Path.GetFileNameWithoutExtension(filename)} {++i}{Path.GetExtension(filename)}";
            }
            return rtn;
        }

        /// <summary>
        /// Returns the created item, or null when its child task faulted. Cancellation, demo-limit
        /// exceptions and an abort from a prompt are thrown, and they propagate up through the
        /// recursion.
        /// </summary>
        private FileSystemItem CopySrcFSI(FileSystemItem srcFSI, FileSystemItem targetFSI)
        {
            var token = this.CancelTokenSrc.Token;
            token.ThrowIfCancellationRequested();

            if (srcFSI.IsDirectory)
            {
                var targetFilename = srcFSI.DisplayName;
                // Only the increment policy renames the folder. Any other policy passes the source
                // name unchanged to IEActionNewFolder.
                if (DirectoryExistsAction == DirectoryExistsBehavior.increment)
                    targetFilename = IncrementFilenameNameIfNeeded(targetFilename, targetFSI);

                var createDirAction = new IEActionNewFolder(targetFilename, targetFSI, CancelTokenSrc.Token);
                ChildTasks.Push(createDirAction);

                createDirAction.StartAndWait(true);
                // When folder creation faults, the whole subtree is skipped. The fault stays in
                // ChildTasks for the final error summary.
                if (createDirAction.Task.IsFaulted)
                    return null;

                var outputDirectory = createDirAction.Result;
                // Children are loaded before the loop. LoadChildrenTask may be null, and then
                // nothing is loaded here.
                srcFSI.LoadChildrenTask?.StartAndWait(false);

                if (srcFSI.Children != null)
                {
                    int copied = 0;

                    foreach (var child in srcFSI.ChildrenToCopy)
                    {
                        token = CancelTokenSrc.Token;
                        token.ThrowIfCancellationRequested();

                        // The recursive result is ignored. Only the top-level result ends up in
                        // DestinationPaths.
                        CopySrcFSI(child, outputDirectory);

                        // The check runs after each child is copied. With the post-increment,
                        // copied reads 0 through 9 for the first ten children, and the exception
                        // comes after the eleventh.
                        if (srcFSI.FSIType.In(FSItemType.MediaPlaylist, FSItemType.MediaRoot) && !RegistrationManager.AppIsRegistered)
                            if (copied++ >= 10)
                                throw new RegistrationRequiredException("Media transfer limited to batches of 10 in demo mode");
                    }
                }
                targetFSI.RefreshChildren();
                return outputDirectory;
            }

            // Checked before every file copy. Once ten tracks or photos are in ChildTasks, the
            // next file of any type stops the transfer.
            if (HasReachedDemoLimits)
                throw new RegistrationRequiredException("In the demo of iExplorer, file transfers of this type are limited to batches of 10", true);

            // With the abort policy, an existing file of the same name prompts the user. The
            // answer changes the policy, or throws to end the transfer.
            if (FileExistsAction == FileExistsBehavior.abort && targetFSI.ChildWithPath(srcFSI.FileNameForDragging) != null)
                ShowFileExistsPrompt(srcFSI);

            FileSystemItem rtn = null;
            // Each file copy is its own child task, so its fault is recorded on that task and does
            // not end the whole transfer. rtn is captured by the lambda and read after
            // StartAndWait.
            var copyAction = new IETask(() =>
            {
                ActiveTransfer = srcFSI;
                IETaskStack.SharedInstance.OnTaskStatusChanged();
                try
                {
                    rtn = targetFSI.CopyNodeIntoChildren(
                    srcFSI,                     // source 
                    IETransferActionType.Copy,  // transfer type
                    CancelToken,                // cancel token
                    FileExistsAction);
                }
                catch (Exception ex)
                {
                    // Puts the file name into the message. The continuation shows only the first
                    // message of each faulted child.
                    throw new Exception($"Copying '{srcFSI.FileNameForDragging}' failed: {ex.Message}");
                }

            }, $"Copying {srcFSI.FileNameForDragging}")
            {
                CompletionSummaryCategory = "File Transfer",
                SrcFSI = srcFSI
            };
            ChildTasks.Push(copyAction);

            targetFSI.RefreshChildren();
            copyAction.StartAndWait(true);
            // TargetPath stays null when the copy produced nothing.
            copyAction.TargetPath = rtn?.FullPath;
            if (!copyAction.Task.IsFaulted)
                return rtn;
            return null;
        }

        /// <summary>
        /// Evaluates whether or not the copy operation should be aborted for demo mode, if the client has exceeded the 10-item
        /// copy limit.
        /// </summary>
        private bool HasReachedDemoLimits
        {
            get
            {
                if (RegistrationManager.AppIsNotRegistered)
                {
                    // A null ChildTasks makes the comparison null >= 10, which is false.
                    return ChildTasks?
                        .Count(x => x.SrcFSI?.FSIType.In(FSItemType.MediaTrack, FSItemType.Photo) == true) >= 10;
                }
                return false;
            }
        }

        /// <summary>
        /// Does some up-front setup and then calls CopySrcFSI to copy each source
        /// node and any subnodes of it.
        /// </summary>
        private void StartAction()
        {
            LowDiskSpaceMonitor.SharedInstance.UpdateAvailableDiskSpace();
            // A lone file is copied on this thread without a child task, under TargetFilename if
            // one was resolved. Its exceptions fault this task directly.
            if (SrcFSI?.IsDirectory == false)
            {
                // A file of the name already there is asked about as in a folder's copy (Add Files:
                // the target gave nothing back, so nothing was copied and the transfer said complete).
                if (FileExistsAction == FileExistsBehavior.abort && TargetParentFSI.ContainsChildNamed(TargetFilename ?? SrcFSI.FileNameForDragging))
                    ShowFileExistsPrompt(SrcFSI);
                var ffsiOrFile = this.TargetParentFSI.CopyFileNodeIntoChildren(
                    this.SrcFSI,
                    IETransferActionType.Copy,
                    this.CancelToken,
                    this.FileExistsAction,
                    TargetFilename);

                // A single file gives exactly one destination path.
                DestinationPaths.Add(ffsiOrFile.FullPath);
                return;
            }
            if (this.SourceFSIs == null)
                this.SourceFSIs = new List<FileSystemItem>();
            // A directory given as srcFSI joins the list and goes through the recursive path.
            if (SrcFSI != null)
                this.SourceFSIs.Add(SrcFSI);

            foreach (var fsi in SourceFSIs)
            {
                // Only the abort policy prompts. After a Yes or No the policy is no longer abort,
                // so later directories are not asked about.
                if (DirectoryExistsAction == DirectoryExistsBehavior.abort && fsi.IsDirectory && TargetParentFSI.ContainsChildNamed(fsi.DisplayName))
                {
                    ShowDirectoryExistsPrompt(fsi);
                }

                var rtn = CopySrcFSI(fsi, this.TargetParentFSI);
                if (rtn != null)
                    DestinationPaths.Add(rtn.FullPath);
            }
        }

        /// <summary>
        /// Dispatcher.Invoke runs the dialog on the UI thread and blocks the copy thread until it
        /// returns. An exception thrown in the callback is rethrown to the caller, so cancelling
        /// faults the transfer.
        /// </summary>
        private void ShowFileExistsPrompt(FileSystemItem srcFSI)
        {
            IEMainWindow.ActiveWindow.Dispatcher.Invoke(() =>
            {
                var dr = System.Windows.Forms.MessageBox.Show(
                    $"A file named {srcFSI.DisplayName} already exists.  Would you" +
                    $" like to replace the existing file with the new one? " +
                    $"\r\n  Yes - Replace Existing  " +
                    $"\r\n  No - Keep both files",
                    @"File already exists",
                    System.Windows.Forms.MessageBoxButtons.YesNoCancel);

                // Yes means replace and No means increment. Either answer also applies to every
                // later conflicting file, so the prompt appears at most once.
                switch (dr)
                {
                    case System.Windows.Forms.DialogResult.Yes:
                        FileExistsAction = FileExistsBehavior.replace;
                        break;
                    case System.Windows.Forms.DialogResult.No:
                        FileExistsAction = FileExistsBehavior.increment;
                        break;
                    default:
                        // Cancel, or closing the box, ends the transfer. This exception propagates
                        // through CopySrcFSI or StartAction.
                        throw new Exception("Transfer aborted by user");
                }
            });
        }

        /// <summary>
        /// Works like ShowFileExistsPrompt, but for folders: Yes merges into the existing folder,
        /// and No copies under a numbered name.
        /// </summary>
        private void ShowDirectoryExistsPrompt(FileSystemItem fsi)
        {
            IEMainWindow.ActiveWindow.Dispatcher.Invoke(() =>
            {
                var dr = System.Windows.Forms.MessageBox.Show(
                    $"A directory named {fsi.DisplayName} already exists.  Would you like to merge the directory being copied into the existing one?",
                    @"Directory already exists",
                    System.Windows.Forms.MessageBoxButtons.YesNoCancel);

                switch(dr)
                {
                    case System.Windows.Forms.DialogResult.Yes:
                        DirectoryExistsAction = DirectoryExistsBehavior.merge;
                        break;

                    case System.Windows.Forms.DialogResult.No:
                        DirectoryExistsAction = DirectoryExistsBehavior.increment;
                        break;
                    default:
                        throw new Exception("Transfer aborted by user");
                }
            });
        }
    }
}
