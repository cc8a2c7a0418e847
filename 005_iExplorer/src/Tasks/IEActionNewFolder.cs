using System;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;

namespace iExplorer.Tasks
{
    /// <summary>
    /// Makes a folder in the target folder; Result is the new folder's item. Fails when the target
    /// could not make it.
    /// </summary>
    public class IEActionNewFolder : IETask
    {
        public string NewFolderName { get; }
        public FileSystemItem TargetParentFSI { get; }
        public FileSystemItem Result { get; private set; }

        public override string Description => $"Creating folder {NewFolderName}...";

        public IEActionNewFolder(string newFolderName, FileSystemItem targetParentFSI, CancellationToken cancelToken)
            : this(newFolderName, targetParentFSI, cancelToken, new StrongBox<IEActionNewFolder>()) { }

        // The base puts the task on the task stack, which watches its Task, so the Task is made
        // before this object is and reaches StartAction through the holder.
        private IEActionNewFolder(string newFolderName, FileSystemItem targetParentFSI, CancellationToken cancelToken, StrongBox<IEActionNewFolder> self)
            : base(() => self.Value.StartAction())
        {
            self.Value = this;
            NewFolderName = newFolderName;
            TargetParentFSI = targetParentFSI;
            CancelToken = cancelToken;
        }

        public void StartAction()
        {
            CancelToken.ThrowIfCancellationRequested();
            Result = TargetParentFSI.AddNewFolderChild(NewFolderName, false) ?? throw new Exception($"Unable to create folder {NewFolderName}");
            // The new folder's children are loaded so that items copied into it later find it listed.
            Result.LoadChildrenTask?.StartAndWait(true);
        }
    }
}
