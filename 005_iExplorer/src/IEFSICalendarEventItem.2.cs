using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Web;
using System.Runtime.InteropServices;
using iExplorer.Database_Parsing.Backups.Calendar;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Utilities;
using iExplorer.mbdbdump;

namespace iExplorer
{
    /// <summary>
    /// Read-only calendar event, named after its display date.
    /// </summary>
    class IEFSICalendarEventItem : IEFileSystemItem
    {

        private readonly IECalendarEventItem _calendarEventItem;
        
        public IEFSICalendarEventItem(IEFSICalendarRoot calRoot, IECalendarEventItem calEvent)
            : base(calRoot, FSItemType.CalendarEventItem, isFolderAndIsReal: true)
        {
            _calendarEventItem = calEvent;
        }

        public override bool IsReadOnly()
        {
            return true;
        }

        public override string DisplayName
        {
            get
            {
                // Get rid of invalid characters in the name.
                string rawName = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(_calendarEventItem._displayDate.ToString());

                // Now make sure the name has a vcf extension.
                string fileName = System.IO.Path.ChangeExtension(rawName, ".vcf");
                return fileName;
            }
            set
            {
                // We're not allowing renaming, so we just ignore this for now
            }
        }

    } // end IEFSICalendarEventItem

    //
    // IEFSIBackupAccess
    //
    //
    // Purpose: Special singleton FSI that allows browsing backups used by iTunes to allow exploration
    //    and retrieval of data backed up by those backups.
    //
    // Context: IEFileSystemItem
    //
    //
    class IEBackupAccessFSI : IEFileSystemItem
    {
        /// <summary>
        /// Set by the first constructor call and never cleared, so a second instance always throws.
        /// </summary>
        private static IEBackupAccessFSI _sharedInstance;

        public IEBackupAccessFSI(IEFileSystemItem prnt)
            : base(prnt, FSItemType.LocalBackupRoot, isFolderAndIsReal: true)
        {
            // Only one instance may exist. A second construction throws before any state changes.
            if (_sharedInstance != null)
            {
                Exception e = new Exception("Tried to initialize IEBackupAccessFSI twice, this is a singleton, there can be only one.");
                throw e;
            }

            _sharedInstance = this;

            _displayName = "Browse iTunes Backups";
            _fileOrFolder = IEFileSystemItemFolderOrFile.Folder;

            // A failure while listing backups is logged and swallowed. The node still ends up
            // Loaded and shows whatever children were added before the failure.
            try
            {
                // This lists the iTunes backup folders found on this computer; null is passed as
                // the argument.
                string[] validBackupPaths = MPDeviceBackup.GetValidBackupPaths(null);

                // The children are cleared first, so a partial failure leaves only the backups
                // added before it.
                this.SetChildrenAsEmpty_ThreadSafe();

                if (validBackupPaths != null && validBackupPaths.Length > 0)
                {
                    foreach (string backupPath in validBackupPaths)
                    {
                        IEBackupFSI backupFSI = new IEBackupFSI(this, backupPath);
                        this.AddChildNode_ThreadSafe(backupFSI);
                    }
                    
                    IsExpandedInNavbar = true;
                }
            }
            catch (Exception e)
            {
                TorriVo.LogViewer.LogEvent("IEBackupAccessFSI caught an exception: " + e.ToString());
            }

            // Marked Loaded even on an exception, so no lazy reload is attempted later.
            _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
            // Expanded in the navbar even when no backups were found.
            IsExpandedInNavbar = true;
        }

        internal override IENavbarIconType NavbarIcon
        {
            get { return IENavbarIconType.InternalDisk; }
        }

        public override bool IsReadOnly()
        {
            return true;
        }

        public static IEBackupAccessFSI SharedInstance
        {
            get
            {
                return _sharedInstance;
            }
        }
    } // IEBackupAccessFSI

    //
    // IEBackupExplorerFSI
    //
    //
    // Purpose: FSI that represents a single backup, either within the Backup Access FSI folder or
    //    mounted directly with an IEMountableDeviceFSI.
    //
    // Context: IEFileSystemItem
    //
    //
    class IEBackupExplorerFSI : IEFileSystemItem, MPDeviceBackupDelegate
    {
        public const string busyStatus_LoadingBackupDatabase = "Loading Backup Database...";
        private BackupLoadState _backupLoadState;
        private bool _backupDecisionMade;

        public IEBackupExplorerFSI(IEBackupFSI parentBackupFSI)
            : base(parentBackupFSI, FSItemType.DeviceBackupExplorer, (string)null, "Backup Explorer", true)
        {
            _backupLoadState = BackupLoadState.NotLoaded;
        }

        public BackupLoadState BackupExplorerLoadState
        {
            get { return _backupLoadState; }
        }

        public IDeviceLibrary.IDIDevice Device
        {
            get
            {
                return this.BackupRootFSI.Device;
            }
        }

        /// <summary>
        /// Chooses whether to run a fresh backup, parse the existing one, or do nothing, asking the
        /// user when a device is attached. It runs through InvokeOnActiveOrNow, which is the entry
        /// point for the message boxes.
        /// </summary>
        private void _DelayedBackup()
        {
            MPDeviceBackup backup = BackupRootFSI.Backup;
            bool performBackup = false;
            bool performParse = true;

            // performBackup and performParse are captured and set inside the action, then read at
            // its end.
            IEMainWindow.InvokeOnActiveOrNow(false, new Action(() =>
            {
                MPDeviceBackup.DeviceBackupState backupState =
                    backup.DoesiTunesBackupExist();

                if (backupState == MPDeviceBackup.DeviceBackupState.NoBackupExists)
                {
                    // We will support mounting a backup that is not for an actual device
                    if (this.BackupRootFSI.Device == null)
                    {
                        performBackup = false;
                        performParse = false;
                    }
                    else
                    {
                        var win = new MPMessageBox();
                        win.Owner = System.Windows.Application.Current.MainWindow;
                        win.Title = "No iTunes Backup";
                        win.MessageHeaderText = "No backup data exists for this device on the computer. Choose 'Yes' to back up the selected device's data now. (This may take a few minutes.)";
                        win.LeftButtonText = "Yes";
                        win.RightButtonText = "No";
                        win.RightButtonFocus();
                        win.DontShowText = null;
                        win.Display();
                        // Declining leaves both flags false, so no loading indicator is shown and
                        // the children are marked loaded below.
                        performParse = performBackup = (win.Result == MPMessageBox.UserResponse.LeftButton);
                    }
                }
                else if (backupState == MPDeviceBackup.DeviceBackupState.ExistsNotEncrypted ||
                        backupState == MPDeviceBackup.DeviceBackupState.ExistsEncrypted)
                {
                    if (this.BackupRootFSI.Device == null)
                    {
                        // Without a device, an existing backup can only be parsed.
                        performBackup = false;
                        performParse = true;
                    }
                    else
                    {
                        // -1 means the age is unknown, which is treated like an old backup, so the
                        // user is asked.
                        int numberOfDaysSinceLastBackup = -1;
                        string backupPath = Path.Combine(
                                                MPDeviceBackup.DefaultBasePath,
                                                BackupRootFSI.GetDeviceRootFSI().Device.deviceID);
                        if (Directory.Exists(backupPath))
                        {
                            DateTime? lastBackup = mbdb.LastBackedupDate(backupPath);
                            if (lastBackup != null)
                            {
                                DateTime dt = (DateTime)lastBackup;
                                // Uses whole days, so a backup from 23 hours ago counts as 0 and
                                // no prompt is shown.
                                numberOfDaysSinceLastBackup = (DateTime.Now - dt).Days;
                            }
                        }

                        if (numberOfDaysSinceLastBackup != 0)
                        {
                            var win = new MPMessageBox();
                            win.Owner = System.Windows.Application.Current.MainWindow;
                            win.Title = "Refresh Backup?";
                            // Gives "1 day" but "2 days"; -1 would show as "-1 days".
                            string daysDesc = numberOfDaysSinceLastBackup == 1 ? "" : "s";
                            win.MessageHeaderText = String.Format("This device was last backed up {0} day{1} ago.  Choose 'Refresh' to load the latest backup data from the selected device. Otherwise, simply show data collected from the most recent backup.", numberOfDaysSinceLastBackup.ToString(), daysDesc);
                            win.LeftButtonText = "Refresh";
                            win.RightButtonText = "Use Last Backup";
                            win.RightButtonFocus();
                            win.DontShowText = null;
                            win.Display();
                            // performParse stays true, so declining a refresh still parses the
                            // last backup.
                            performBackup = (win.Result == MPMessageBox.UserResponse.LeftButton);
                        }
                        else
                        {
                            performBackup = false;
                            performParse = true;
                        }
                    }
                }
                else
                {
                    // An unreadable backup state shows a message and returns before the loading
                    // indicator is shown.
                    IEBackupFSI.ShowMessageForUnreadableBackup(backupState);
                    _lastRefreshChildrenDate = DateTime.Now;
                    return;
                }
                
                // The indicator is shown before the async work starts. OnBackupCompleted and
                // OnBackupError hide it.
                if ((performBackup || performParse) && IETabItemControl.GlobalActiveTabItemControl != null)
                {
                    IETabItemControl.GlobalActiveTabItemControl.ShowLoadingUIElement(
                        true, "Performing backup, please wait...");
                }
                
                if (performBackup)
                {
                    backup.BackupAndParseAsync(MPDeviceBackup.DefaultBasePath, this);
                }
                else if (performParse)
                {
                    backup.ParseAsync(MPDeviceBackup.DefaultBasePath, this);
                }
                else
                {
                    if (_children == null)
                    {
                        _children = new ObservableCollection<IEFileSystemItem>();
                    }
                    _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
                }
                
                // Set even when no backup or parse was started.
                _lastRefreshChildrenDate = DateTime.Now;
            }));
        }

        public override void RefreshChildren()
        {
            // Runs only once: the status moves to Loading and stays there until a backup callback,
            // or a declined backup, sets Loaded.
            if (_childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded)
            {
                // Add field so we don't run this again if we come
                //   through this point once.
                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;

                // Ensures the backup prompt is shown at most once for this item.
                if (!_backupDecisionMade)
                {
                    _backupDecisionMade = true;
                    _DelayedBackup ();
                }
            }
        }

        public override ObservableCollection<IEFileSystemItem> Children
        {
            get
            {
                // Reading Children can start the backup decision and its dialogs the first time.
                if (_childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded)
                    RefreshChildren();
                return _children;
            }
        }

        /// <summary>
        /// Finds a node by backup domain name and slash-separated path, for example domain
        /// "HomeDomain" with "Library/SMS". It returns null if the domain has not been loaded yet.
        /// </summary>
        public IEBackupPathFSI GetBackupPathFSI(string domain, string path)
        {
            IEBackupPathFSI parent = null;
            if (_childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded)
                RefreshChildren();
            // The cast assumes every child is an IEBackupPathFSI, which holds once
            // OnBackupCompleted has filled the list.
            foreach (IEBackupPathFSI child in _children)
            {
                if (child.DisplayName == domain)
                {
                    parent = child;
                    break;
                }
            }

            if (parent == null)
                return null;

            List<string> names = new List<string>(path.Split('/'));
            return (IEBackupPathFSI)parent.FindGrandchildWithPath(names);
        }

        public void OnBackupCompleted(MPDeviceBackup backup)
        {
            MPDeviceBackup backupRootBackup = BackupRootFSI.Backup;
            // Callbacks for a backup other than this root's backup only clear the loading
            // indicator.
            if (backupRootBackup == backup)
            {
                string[] domains = backup.DomainNames();

                // Since we display the top level backup paths from this "Backup Explorer" FSI, 
                //    it's easiest to just create those top level folders right here
                IEMainWindow.InvokeOnActiveOrNow(true, new Action(() =>
                {
                    _children.Clear();
                    foreach (string domain in domains)
                    {
                        IEBackupPathFSI domainFSI = new IEBackupPathFSI(this, domain, "/");
                        _children.Add(domainFSI);
                    }
                }));

                // The final change is to reflect the loaded state.  
                // Setting this to Loaded only after the backup is finished is 
                //    a these backup loading cases is obviously critical.
                RefreshNavbarChildren();
                // Loaded is set after the children are rebuilt, so readers do not see an empty
                // loaded list.
                _childrenAreLoaded = IEFileSystemItem.IEFSIChildrenLoadingStatus.Loaded;
                _backupLoadState = BackupLoadState.Finished;

                // Now that we're done, if we have an auto-mount iDevice wanting to
                //    mount the data later, we are ready for that now.
                IEMountDevice.HandleAutoMounting();

                // We have a problem where we wait so long for the backup to complete
                //   that even though the root FSI has been "mounted" and the auto-mount
                //   process has been complete, we don't navigate to the "Backup Explorer"
                //   FSI full enough.  It goes to the "Library" directory, but not in
                //   the path to show the "Backup Explorer". 
                // At this point, I think we've waited long enough, so I'm not sure why we 
                //   end up below the "Backup Explorer" FSI, but perhaps there's a thread
                //   issue that ended our here before it should have, such that the code below
                //   isn't resetting this.

                if (IEMainWindow.ActiveWindow != null)
                {
                    IEFileSystemItem fsiDir = IEMainWindow.ActiveWindow.SelectedFSIDirectory;
                    // SelectedFSIDirectory is dereferenced without a null check.
                    if (fsiDir.ParentNode != null && fsiDir.ParentNode.FSIType == FSItemType.DeviceBackupRoot)
                    {
                        IETabItemControl tic = IEMainWindow.ActiveWindow.iEMainControl1.iETabControl1.iETabItemControl1;
                        // Invoke blocks until the tab's dispatcher has redrawn the content.
                        tic.Dispatcher.Invoke(new Action(() =>
                        {
                            tic.updateCenterContentAreaWithFSI(fsiDir);
                        }));
                    }
                }
            } // backup == backupRootBackup

            if (IETabItemControl.GlobalActiveTabItemControl != null)
            {
                IETabItemControl.GlobalActiveTabItemControl.ShowLoadingUIElement(false, "");
            }
        }

        public void OnBackupError(MPDeviceBackup backup)
        {
            // Guarantees a non-null children list, so the node can be shown as loaded after a
            // failure.
            if (_children == null)
            {
                _children = new ObservableCollection<IEFileSystemItem>();
            }
            
            // A failed backup still counts as loaded, which stops RefreshChildren from prompting
            // again.
            _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
            _backupLoadState = BackupLoadState.Finished;

            Console.Out.WriteLine("Got an error with the backup: {0}",backup.ErrorMessage);

            if (IETabItemControl.GlobalActiveTabItemControl != null)
            {
                IETabItemControl.GlobalActiveTabItemControl.ShowLoadingUIElement(false, "");
            }
        }

        internal override IENavbarIconType NavbarIcon
        {
            get
            {
                return IENavbarIconType.Backup;
            }
        }

        public override bool IsReadOnly()
        {
            return true;
        }

        public override string MountedRelativePath
        {
            get
            {
                return "Backup Domains";
            }
        }

        public override bool IsMountable
        {
            get
            {
                return true;
            }
        }

        public override string SpecialIconPath
        {
            get
            {
                // For now, use the default backup icon
                return "/iExplorer;component/Images/Custom Folder Images/Backups256.png";
            }
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get
            {
                // We don't need to do the special IESI thing since we're 
                //   setting the SpecialIconPath directly to "Folder Placeholders"
                return IESpecialIconStatus.Loaded;
            }
            set
            {
            }
        }

        public override bool HandlesContextMenu_ViewInExplorer
        {
            get { return true; }
        }

        public override void Action_ViewInExplorer()
        {
            // Failures while opening Explorer are ignored.
            try
            {
                if (DeviceBackup != null && DeviceBackup._fullPath != null)
                {
                    ShowSelectedInExplorer.FileOrFolder(DeviceBackup._fullPath, false);
                }
            }
            catch (Exception) { }
        }

        public MPDeviceBackup DeviceBackup
        {
            get { return BackupRootFSI.Backup; }
        }
    } // IEBackupExplorerFSI
} // end namespace iExplorer
