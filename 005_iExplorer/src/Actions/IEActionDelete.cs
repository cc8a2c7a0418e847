/*
 * Removes either one item or a list of items from their parent nodes in the item tree. A single
 * item is removed by a direct call to RemoveChildNode. Each item in a list gets its own
 * IEActionDeleteInternal, which is added to SubActions and run synchronously in list order. After
 * that loop, the first item's parent is selected in the navigation bar. The stored result controls
 * the " with Errors" suffix in the display text.
 */
using System.Collections.Generic;
using BriviTor_WPF;

namespace iExplorer.Actions
{
    internal class IEActionDelete : IEAction
    {
        private readonly List<IEFileSystemItem> _sourceFSIs = null;
        private readonly IEFileSystemItem _sourceFSI = null;

        public IEActionDelete(List<IEFileSystemItem> srcArray) : base(IEActionType.Delete, "removedtoken.png")
        {
            _sourceFSIs = srcArray;
        }

        public IEActionDelete(IEFileSystemItem srcFSI) : base(IEActionType.Delete, "removedtoken.png")
        {
            _sourceFSI = srcFSI;
        }

        public override void StartAction()
        {
            Start();
        }

        /// <summary>
        /// Always reports true; the removal itself is left entirely to the parent node.
        /// </summary>
        private bool deleteFSI(IEFileSystemItem fsi)
        {
            bool success = true;

            fsi.ParentNode.RemoveChildNode(fsi);

            return success;
        }

        public bool Start()
        {
            bool success = true;

            // When there is neither a single item nor a non-empty list, nothing is removed and
            // success stays true.
            if (_sourceFSI != null)
            {
                success = deleteFSI(_sourceFSI);
            }
            else if (_sourceFSIs != null && _sourceFSIs.Count > 0)
            {
                // Read before any item is removed, so this parent can still be selected once the
                // loop ends.
                IEFileSystemItem firstParentNode = _sourceFSIs[0].ParentNode;

                foreach (IEFileSystemItem fsi in _sourceFSIs)
                {
                    IEActionDeleteInternal deleteFSIAction = new IEActionDeleteInternal(fsi);
                    SubActions.Add(deleteFSIAction);
                    // Each pass overwrites success, so the final value is the last sub-action's
                    // result. For example, if the second of three fails and the third succeeds,
                    // the result is true.
                    success = deleteFSIAction.StartActionInternal();
                }

                firstParentNode.IsSelectedInNavbar = true;
            }

            b_didFinishSuccessfully = success;
            return success;
        }

        public override string BusyStatusMessage
        {
            get { return "Deleting..."; }
        }

        public override string DisplayPathTextBlock
        {
            get
            {
                // The suffix is empty when the stored result is true and reads " with Errors" when
                // it is false.
                string status = (b_didFinishSuccessfully) ? "" : " with Errors";

                if (b_isFinished)
                {
                    if (_sourceFSI != null)
                    {
                        return string.Format("Deleted '{0}'{1}", _sourceFSI.DisplayName, status);
                    }
                    else
                    {
                        return string.Format("Deleted files{0}", status);
                    }
                }
                else
                {
                    if (_sourceFSI != null)
                    {
                        return string.Format("Deleting '{0}'{1}", _sourceFSI.DisplayName, status);
                    }
                    else
                    {
                        return string.Format("Deleting file(s){0}", status);
                    }
                }
            }
        }
    }
}
