using System;
using Selmelin;

namespace iExplorer.Actions
{
    class IEActionCopyInternal : IEAction
    {
        private IEFileSystemItem _srcFSI;
        public override IEFileSystemItem SourceFSI
        {
            get
            {
                return _srcFSI;
            }
        }

        private IEFileSystemItem _targetParentFSI;
        public override IEFileSystemItem TargetParentFSI
        {
            get
            {
                return _targetParentFSI;
            }
        }

        public IEActionCopyInternal(IEFileSystemItem srcFSI, IEFileSystemItem targetParentFSI)
            : base(IEActionType.CopyFileInternal, "copiedtoken.png")
        {
            _srcFSI = srcFSI;
            _targetParentFSI = targetParentFSI;
            b_isSubaction = true;
        }

        /// <summary>
        /// The copy runs synchronously inside the status block; the result is true only when it
        /// gave the copied item (a failed, cancelled or thrown copy gives none).
        /// </summary>
        public bool Start()
        {
            bool returnValue = false;
            this.b_isExecuting = true;

            MPStatusManager.SimpleStatusBlock(this.BusyStatusMessage, () =>
            {
                _dateExecuted = DateTime.Now;
                returnValue = _targetParentFSI.CopyNodeIntoChildren(_srcFSI, IETransferActionType.Copy) != null;
                // do NOT refresh IE views here -- it is already done in CopyNodeIntoChildren which ~actually~ copies the files.
            });

            this.b_isExecuting = false;
            base.b_didFinishSuccessfully = returnValue;
            return returnValue;
        }

        public override string BusyStatusMessage
        {
            get
            {
                return String.Format("Copying {0} to {1}...", _srcFSI.DisplayName, _targetParentFSI.DisplayName);
            }
        }

        public override void Cancel()
        {
            // Cancelling goes to the target folder item, which stops whatever operation it has
            // running.
            _targetParentFSI.CancelOperation();
        }

        public override string DisplayPathTextBlock
        {
            get
            {
                // The wording follows b_isExecuting, so a finished sub-copy reads Copied while a
                // running one reads Copying.
                if (this.b_isExecuting == true)
                {
                    return String.Format("Copying {0} to {1}...", _srcFSI.DisplayName, _targetParentFSI.DisplayName);
                }
                else
                {
                    return String.Format("Copied {0} to {1}...", _srcFSI.DisplayName, _targetParentFSI.DisplayName);
                }
            }
        }
    }
}
