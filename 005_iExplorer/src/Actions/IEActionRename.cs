/*
 * Renames one device or local item after the user confirms, or without asking in silent mode. It
 * only acts when the item reports CanBeRenamed and the new name is not empty; otherwise it does
 * nothing. After a successful rename, the item's display name is updated without creating another
 * action, and the item, its parent's children and its UI are refreshed. A cancelled rename only
 * refreshes the item's UI.
 */
using System;
using System.Collections.Generic;

using System.Windows;
using System.Windows.Controls;
using System.IO;
using IDeviceLibrary;
using iExplorer.Utilities;

namespace iExplorer.Actions
{
    class IEActionRename : IEAction
    {
        private readonly string _newName;
        private readonly IEFileSystemItem _srcFSI;
        /// <summary>
        /// Cached on first read, so the message keeps the old display name even after the rename
        /// changes it.
        /// </summary>
        private string _busyStatusMsg;



        public IEActionRename(string newName, IEFileSystemItem targetFSI) : base(IEAction.IEActionType.Rename, "renamedtoken.png")
        {
            _newName = newName;
            _srcFSI = targetFSI;
        }

        #region Display
        public override string BusyStatusMessage
        {
            get
            {
                if (_busyStatusMsg == null)
                {
                    // Built from DisplayName at the first read. For example, renaming "a" to "b"
                    // reads "Renaming a to b" for the action's whole life.
                    _busyStatusMsg = string.Format("Renaming {0} to {1}", _srcFSI.DisplayName, _newName);
                }

                return _busyStatusMsg;
            }
        }

        public override string DisplayPathTextBlock
        {
            get
            {
                if (!b_isFinished)
                {
                    return string.Format("Renaming '{0}' to '{1}'", _srcFSI.DisplayName, _newName);
                }
                else
                {
                    return string.Format("Renamed '{0}' to '{1}'", _srcFSI.DisplayName, _newName);
                }


            }
        }
        #endregion

        #region Source and Target
        public override IEFileSystemItem SourceFSI
        {
            get { return _srcFSI; }
        }
        #endregion

        public override void StartAction()
        {
            if (_srcFSI.CanBeRenamed && _newName.Length > 0)
            {
                MessageBoxResult response = MessageBoxResult.None;
//Confirm Rename

                if (App.IsSilentMode)
                {
                    response = MessageBoxResult.OK;
                }
                else
                {
                    response =
                        MessageBox.Show("Are you sure you want to rename '" + _srcFSI.DisplayName +
                                        "' to '" + _newName + "'?  ",
                                        "Confirm Rename to '" + _newName + "'",
                                        MessageBoxButton.OKCancel, MessageBoxImage.Exclamation, MessageBoxResult.Cancel);
                }

                if (response == MessageBoxResult.OK)
                {
                    if (_srcFSI.FSIType == FSItemType.DevicePath)
                    {
                        // Device renames go through the item's own device and service.
                        IEDevicePathFSI _srcFSIDev = _srcFSI as IEDevicePathFSI;

                        String parentPath = _srcFSI.FullPath;
                        // The item's full path is cut at its last '/' to get the parent folder,
                        // then joined with the new name. For example, "/Media/a.mp3" renamed to
                        // "b.mp3" becomes "/Media/b.mp3".
                        String newDevicePath = MPUtilities.CombineDevicePath(parentPath.Remove(parentPath.LastIndexOf('/')), _newName);

                        _srcFSIDev.Device.Rename(_srcFSI.FullPath, newDevicePath, _srcFSIDev.Service);

                        _srcFSI.SetDisplayNameWithoutIEAction = _newName;
                        _srcFSI.RefreshChildren();
                        // The parent is refreshed too, because it lists the item under its name.
                        _srcFSI.ParentNode.RefreshChildren();
                        _srcFSI.RefreshUI();
                    }
                    else if (_srcFSI.FSIType == FSItemType.LocalPath)
                    {
                        // Forward slashes are turned into backslashes before the parent folder is
                        // taken, so mixed separators still give the right directory.
                        String newLocalPath = Path.Combine(Path.GetDirectoryName(_srcFSI.FullPath.Replace("/", "\\")), _newName);

                        Directory.Move(_srcFSI.FullPath, newLocalPath);

                        _srcFSI.SetDisplayNameWithoutIEAction = _newName;
                        _srcFSI.RefreshChildren();
                        _srcFSI.ParentNode.RefreshChildren();
                        _srcFSI.RefreshUI();
                    }
                    else
                    {
                        // Any item type other than a device or local path stops the rename with an
                        // exception.
                        throw new Exception("Are you sure you can rename this type of file: " + _srcFSI.FSIType);
                    }
                }
                else
                {
                    _srcFSI.RefreshUI();
                }

            } //Else - Disregard 

        }
    }
}
