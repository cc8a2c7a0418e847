/*
 * Creates a named folder under a parent item and returns the new item. The constructor rejects a
 * null name or parent. Start stamps the execution time, adds the child folder, loads the new
 * folder's children and refreshes the parent's UI. StartAction runs the same steps but discards
 * the returned item.
 */
using System;

namespace iExplorer.Actions
{
    class IEActionNewFolder : IEAction
    {
        private readonly string _newName;
        private readonly IEFileSystemItem _targetParentFSI;


        public IEActionNewFolder(string newFolderName, IEFileSystemItem targetParentFSI, bool isSubAction) : base(IEAction.IEActionType.NewFolder, "newfoldertoken.png")
        {
            if (newFolderName == null)
            {
                throw new Exception("New folder name cannot be null");
            }

            if (targetParentFSI == null)
            {
                throw new Exception("Target Parent FSI for the new folder cannot be null");
            }

            _newName = newFolderName;
            _targetParentFSI = targetParentFSI;

            // Marks whether this folder creation runs as part of another action.
            this.b_isSubaction = isSubAction;
        }

        #region Display
        public override string BusyStatusMessage
        {
            get
            {
                var msg = string.Format("Creating new folder named {0}...", _newName);
                return msg;
            }
        }
        #endregion

        #region Source and Target
        public override IEFileSystemItem TargetParentFSI
        {
            get { return _targetParentFSI; }
        }

        public override string newName
        {
            get { return _newName; }
        }
        #endregion

        public override void StartAction()
        {
            this.Start();
        }



        public IEFileSystemItem Start()
        {
            this._dateExecuted = DateTime.Now;

            // The second argument is passed as false to AddNewFolderChild.
            IEFileSystemItem newFSI = _targetParentFSI.AddNewFolderChild(_newName, false);

             // Load the children of this new folder so that they are placed in a dictionary for new children
             // added later
            newFSI.LoadChildrenIfNeeded();

            // Refreshes the parent, not the new folder, so the new folder appears in its listing.
            this._targetParentFSI.RefreshUI();

            return newFSI;
        }
    }
}
