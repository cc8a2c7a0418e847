/*
 * Moves one or more items into a target folder, asking the user to confirm each item unless the
 * app runs in silent mode. For each confirmed item, the new path is the target's full path joined
 * with the item's display name, and the item moves itself through MoveWithNewFullPath. A cancelled
 * item is skipped and the loop continues with the next one.
 */
using System;
using System.Collections.Generic;

using System.Windows;
using System.Windows.Controls;
using System.IO;
using iExplorer.Utilities;

namespace iExplorer.Actions
{
    class IEActionMove : IEAction
    {
        public readonly List<IEFileSystemItem> _sourceFSIs;
        public readonly IEFileSystemItem _targetParentFSI;

       

        public IEActionMove(List<IEFileSystemItem> srcArray, IEFileSystemItem targetParentFSI) : base(IEAction.IEActionType.Move, "movedtoken.png")
        {
            _sourceFSIs = srcArray;
            _targetParentFSI = targetParentFSI;
        }

        /// <summary>
        /// Wraps a single item in a new list, so StartAction handles both constructors the same
        /// way.
        /// </summary>
        public IEActionMove(IEFileSystemItem srcFSI, IEFileSystemItem targetParentFSI) : base(IEAction.IEActionType.Move, "movedtoken.png")
        {
            _sourceFSIs = new List<IEFileSystemItem>();
            _sourceFSIs.Add(srcFSI);

            _targetParentFSI = targetParentFSI;
        }

        #region Display
        public override string BusyStatusMessage
        {
            get
            {
                return String.Format("Moving file(s) to {0}...", _targetParentFSI.DisplayName);
            }
        }
        #endregion

        #region Source and Target
        public override List<IEFileSystemItem> SourceFSIs
        {
            get { return _sourceFSIs; }
        }

        public override IEFileSystemItem TargetParentFSI
        {
            get { return _targetParentFSI; }
        }
        #endregion

        public override void StartAction()
        {
            foreach (var sfsi in _sourceFSIs)
            {
                MessageBoxResult response = MessageBoxResult.None;
                //Confirm Move

                if (App.IsSilentMode)
                {
                    response = MessageBoxResult.OK;
                }
                else
                {
                    // Cancel is the default button, so pressing Enter does not move the item.
                    response =
                        MessageBox.Show("Are you sure you want to move '" + sfsi.FullPath +
                                        "' into '" + _targetParentFSI.DisplayName + "'?  ",
                                        "Confirm Moving '" + sfsi.DisplayName + "'",
                                        MessageBoxButton.OKCancel, MessageBoxImage.Exclamation, MessageBoxResult.Cancel);
                }

                if (response == MessageBoxResult.OK)
                {

                    // Calculate new path
                    String newPath = null;
                    // Device paths are joined with Unix-style separators; all other targets use
                    // the Windows path rules. For example, "/Media" and "a.mp3" give
                    // "/Media/a.mp3".
                    if (_targetParentFSI.FSIType == FSItemType.DevicePath)
                    {
                        newPath = IDeviceLibrary.IDPathInfo.UnixPathCombine(_targetParentFSI.FullPath, sfsi.DisplayName);
                    }
                    else
                    {
                        newPath = System.IO.Path.Combine(_targetParentFSI.FullPath, sfsi.DisplayName);
                    }

                    sfsi.MoveWithNewFullPath(newPath);
                }
            }

            
        }
    }
}
