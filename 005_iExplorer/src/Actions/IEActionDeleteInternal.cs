/*
 * A sub-action that removes a single item from its parent node. IEActionDelete runs it
 * synchronously through StartActionInternal instead of queueing it, so it sets the base state
 * flags itself, and its display text changes from "Deleting" to "Deleted" when it finishes.
 */
using BriviTor_WPF;

namespace iExplorer.Actions
{
    internal class IEActionDeleteInternal : IEAction
    {
        private readonly IEFileSystemItem _sourceFSI = null;

        public IEActionDeleteInternal(IEFileSystemItem srcFSI) : base(IEActionType.DeleteInternal, null)
        {
            _sourceFSI = srcFSI;
            b_isSubaction = true;
        }

        private bool deleteFSI(IEFileSystemItem fsi)
        {
            bool success = true;

            fsi.ParentNode.RemoveChildNode(fsi);

            return success;
        }

        /// <summary>
        /// Marks the action as executing before the removal and finished after it. The result is
        /// always true because deleteFSI never reports failure.
        /// </summary>
        public bool StartActionInternal()
        {
            b_isExecuting = true;
            b_isFinished = false;

            bool success = deleteFSI(_sourceFSI);

            b_isFinished = true;
            b_isExecuting = false;
            b_didFinishSuccessfully = success;
            return success;
        }

        public override string DisplayPathTextBlock
        {
            get
            {
                if (b_isFinished)
                {
                    return string.Format("Deleted '{0}'", _sourceFSI.DisplayName);
                }
                else
                {
                    return string.Format("Deleting '{0}'...", _sourceFSI.DisplayName);
                }
            }
        }
    }
}
