/*
 * Copies a list of items into one target folder as a single queued action. Start walks each source
 * in turn: a folder is recreated through a nested IEActionNewFolder and its children are copied
 * recursively into it, and a file goes through an IEActionCopyInternal. Every step is added to
 * SubActions for display and cancellation. Cancel sets a flag that each step checks and also
 * cancels all recorded steps.
 */
using System;
using System.Collections.Generic;

namespace iExplorer.Actions
{
    internal class IEActionCopy : IEAction
    {
        private readonly List<IEFileSystemItem> _sourceFSIs;

        public override List<IEFileSystemItem> SourceFSIs
        {
            get
            {
                return _sourceFSIs;
            }
        }

        private readonly IEFileSystemItem _targetParentFSI;

        public override IEFileSystemItem TargetParentFSI
        {
            get
            {
                return _targetParentFSI;
            }
        }

        public IEActionCopy(List<IEFileSystemItem> srcArray, IEFileSystemItem targetParentFSI)
            : base(IEActionType.Copy, "copiedtoken.png")
        {
            _sourceFSIs = srcArray;
            _targetParentFSI = targetParentFSI;
        }
        /// <summary>
        /// Wraps the single item in a new list so Start and the display code handle one path for
        /// both constructors.
        /// </summary>
        public IEActionCopy(IEFileSystemItem srcFSI, IEFileSystemItem targetParentFSI)
            : base(IEActionType.Copy, "copiedtoken.png")
        {
            _sourceFSIs = new List<IEFileSystemItem>();
            _sourceFSIs.Add(srcFSI);
            _targetParentFSI = targetParentFSI;
        }

        /// <summary>
        /// Returns false when cancelled, when the folder cannot be created, or when any copy in the
        /// subtree fails. A failing child stops the remaining siblings in that folder, and the
        /// target is still refreshed before returning.
        /// </summary>
        private bool CopySrcFSI(IEFileSystemItem srcFSI, IEFileSystemItem targetFSI)
        {
            if (_isCancelled)
                return false;

            bool retVal = true;
            if (srcFSI.IsDirectory == true)
            {
                // CreateDirectory(name, parentFSIDirectory) -> bool
                IEActionNewFolder newFolderAct = new IEActionNewFolder(srcFSI.DisplayName, targetFSI, true);
                this.SubActions.Add(newFolderAct);

                IEFileSystemItem newFolderFSI = newFolderAct.Start(); // directory creation is NOT async since it will work and be a blank folder

                IETransferDetailsControl.UpdateAllInstances();

                if (newFolderFSI != null)
                {
                    // Children are loaded on demand; a folder whose Children stays null is created
                    // empty and counts as success.
                    srcFSI.LoadChildrenIfNeeded();

                    // ErrorSafeMemberAccess
                    if (srcFSI.Children != null)
                    {
                        int i = 0;
                        foreach (IEFileSystemItem srcSubFSI in srcFSI.Children)
                        {
                            if (_isCancelled)
                                return false;


                            if (CopySrcFSI(srcSubFSI, newFolderFSI) == false)
                            {
                                retVal = false; // break when a suboperation fails
                                break;
                            }

                            // While unregistered, a MediaPlaylist or MediaRoot folder stops after
                            // eleven children: i starts at 0 and is checked after each copy, so
                            // the break follows the child copied with i equal to 10.
                            if ((RegistrationManager.AppIsNotRegistered) && (i >= 10) && (srcFSI.FSIType == FSItemType.MediaPlaylist || srcFSI.FSIType == FSItemType.MediaRoot))
                                break;

                            i++;
                        }
                    }
                }
                else
                {
                    retVal = false; // failed to create directory >> return
                }
            }
            else
            {
                if (_isCancelled)
                    return false;

                IEActionCopyInternal subAct = new IEActionCopyInternal(srcFSI, targetFSI);
                this.SubActions.Add(subAct);

                IETransferDetailsControl.UpdateAllInstances();
                bool didFinish = subAct.Start(); // copy is async do it this way since it takes awhile...
                if (didFinish == false)
                    retVal = false; // if copy fails with no exception 
                IETransferDetailsControl.UpdateAllInstances();
            }
            // Refreshed after every item so views of the target see the new children; a cancel
            // that returns early skips this.
            targetFSI.RefreshChildren();
            return retVal;
        }

        public override void StartAction()
        {
            Start();
        }

        public bool Start()
        {
            bool actSucceeded = true;
            foreach (IEFileSystemItem srcFSI in _sourceFSIs)
            {
                // A failed source does not stop the rest; only a cancel breaks the loop.
                if (CopySrcFSI(srcFSI, _targetParentFSI) == false)
                    actSucceeded = false; // dont break in case other ones succeed though...
                
                IETransferDetailsControl.UpdateAllInstances();

                if (_isCancelled == true)
                {
                    b_didFinishSuccessfully = false;
                    actSucceeded = false;
                    break;
                }
                // once performed the copy is added as a subaction
            }

            return actSucceeded;
        }

        public override string BusyStatusMessage
        {
            get
            {
                // Names only the target folder, since one action may carry many sources.
                return String.Format("Copying file(s) to {0}...", _targetParentFSI.DisplayName);
            }
        }

        bool _isCancelled = false;
        /// <summary>
        /// The flag stops further steps, and cancelling every recorded step reaches the copy
        /// currently running.
        /// </summary>
        public override void Cancel()
        {
            _isCancelled = true;
            foreach (IEAction act in SubActions)
            {
                act.Cancel();
            }
        }
    }
}
