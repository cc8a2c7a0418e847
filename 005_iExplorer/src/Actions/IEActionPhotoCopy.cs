/*
 * Copies one photo item into a local folder node. Start runs CopyNodeIntoChildren inside a status
 * block that shows BusyStatusMessage and records the execution time there. A non-null returned
 * node counts as success. Cancel forwards to the target folder's CancelOperation. SourceFSI and
 * TargetParentFSI expose the two items to the base action.
 */
using BriviTor_WPF;

namespace iExplorer.Actions
{
    internal class IEActionPhotoCopy : IEAction
    {
        private IEFileSystemItem _srcFSI = null;
        private IEFileSystemItem _targetParentFSI = null;

        public IEActionPhotoCopy(IEFSIPhoto srcFSI, IELocalFSI targetParentFSI) : base(IEActionType.CopyPhoto, "copiedtoken.png")
        {
            _srcFSI = srcFSI;
            _targetParentFSI = targetParentFSI;            
            // Marks the copy as a top-level action rather than a sub-action of another.
            b_isSubaction = false;
        }

        public bool Start()
        {
            bool success = false;

            b_isExecuting = true;
            // success and _dateExecuted are both assigned inside the lambda, and the execution
            // time is stamped just before the copy call is made.
            Selmelin.MPStatusManager.SimpleStatusBlock(BusyStatusMessage, () => { _dateExecuted = System.DateTime.Now; success = _targetParentFSI.CopyNodeIntoChildren(_srcFSI, IETransferActionType.Copy, true) != null; });
            b_isExecuting = false;
            // Success only when the copy gave the copied item.
            b_didFinishSuccessfully = success;
            return success;
        }

        public override void StartAction()
        {
            Start();
        }

        public override string BusyStatusMessage
        {
            get
            {
                return string.Format("Copying {0} to {1}...", _srcFSI.DisplayName, _targetParentFSI.DisplayName);
            }
        }

        public override IEFileSystemItem SourceFSI
        {
            get
            {
                return _srcFSI;
            }
        }

        public override IEFileSystemItem TargetParentFSI
        {
            get
            {
                return _targetParentFSI;
            }
        }

        /// <summary>
        /// Cancellation is handled by the target folder, which performs the copy.
        /// </summary>
        public override void Cancel()
        {
            _targetParentFSI.CancelOperation();
        }

        public override string DisplayPathTextBlock
        {
            get
            {
                // The text depends on b_isExecuting, because this class never sets b_isFinished.
                // Whenever Start is not running, the text reads "Copied".
                if (b_isExecuting)
                {
                    return string.Format("Copying {0} to {1}...", _srcFSI.DisplayName, _targetParentFSI.DisplayName);
                }
                else
                {                  
                    return string.Format("Copied {0} to {1}...", _srcFSI.DisplayName, _targetParentFSI.DisplayName);
                }
            }
        }
        
    }

}
