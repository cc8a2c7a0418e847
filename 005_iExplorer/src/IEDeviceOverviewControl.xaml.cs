/*
 * Shows a summary of one connected device inside a tab and turns presses on its overview buttons
 * into navigation in the main window's folder tree. The constructor builds a button manager and
 * places it in the layout. SetCurrentParentFSI then fills the name label, info text, capacity bar
 * and image from a device root item, and enables or disables buttons depending on whether that
 * root reports an iOS-type device. deviceOverviewButtonPressed reads the root item stored by
 * SetCurrentParentFSI, so that call must come first. Two static one-shot flags let a button press
 * leave a request that other code reads once, which clears it.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Imaging;
using IDeviceLibrary;
using iExplorer.Main_Window.Special_Views.Device_Overview;
using iExplorer.Main_Window.Special_Views.Device_Overview.Media_Folder_Warning_Dialog;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEDeviceOverviewControl.xaml
    /// </summary>
    public partial class IEDeviceOverviewControl : IECenterViewAreaUserControl
    {
        /// <summary>
        /// Created once in the constructor; every button item that SetCurrentParentFSI fetches by
        /// type is looked up against this manager.
        /// </summary>
        public IEDeviceOverviewButtonManager _deviceOverviewButtonManager;
        /// <summary>
        /// Stays null until SetCurrentParentFSI runs; deviceOverviewButtonPressed dereferences it
        /// in nearly every case, so a press before that call would throw.
        /// </summary>
        public IEDeviceRootFSI _currentDevRootFSI;
        /// <summary>
        /// Static, so one list is shared by every instance; each constructor call appends to it,
        /// and nothing in this class removes entries.
        /// </summary>
        private static List<IEDeviceOverviewControl> allInstances = new List<IEDeviceOverviewControl> ();

        public IEDeviceOverviewControl (IETabItemControl tic): base (tic)
        {
            // Init component
            InitializeComponent ();

            // This is so we know how many device overview controls we have in memory
            // The count shows how many tabs are showing the device overview control
            allInstances.Add (this);

            // Init button manager
            _deviceOverviewButtonManager = new IEDeviceOverviewButtonManager (this);
            // The manager is only visible once it is added as a child of this grid.
            grid_DeviceOverviewButtonManager.Children.Add (_deviceOverviewButtonManager);
        }

        /// <summary>
        /// Writes one "Name: value" line into tb_DeviceInfo as inlines: a bold label, the plain
        /// value, then a line break. Null or empty values are skipped entirely, so a device that
        /// returns no phone number gets no "Phone Number" line at all. For example, ("Capacity",
        /// "X") yields a bold "Capacity: ", then "X", then a new line.
        /// </summary>
        private void AppendPropertyToStringBuilder (string PropertyName, string value)
        {
            if (value != null && value.Length > 0)
            {
                Bold bold_label = new Bold(new Run(string.Format("{0}: ", PropertyName)));
                tb_DeviceInfo.Inlines.Add (bold_label);

                tb_DeviceInfo.Inlines.Add (new Run (value));
                tb_DeviceInfo.Inlines.Add (new LineBreak ());
            }
        }

        /// <summary>
        /// Set only by the AutoTransfer case of deviceOverviewButtonPressed, just before it
        /// navigates to the media library.
        /// </summary>
        private static bool _iTunesRecoverActionIsPending = false;
        /// <summary>
        /// Reading this property consumes the flag. The first read after it is set returns true and
        /// resets the field to false. Every later read returns false until the field is set again,
        /// so only one reader sees each request.
        /// </summary>
        public static bool iTunesRecoverActionIsPending
        {
            get
            {
                if (_iTunesRecoverActionIsPending)
                {
                    // The field is true here, so negating it simply clears it to false.
                    _iTunesRecoverActionIsPending = !_iTunesRecoverActionIsPending;
                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Set by the VoiceMemos case when the media library's children are not loaded yet, so that
        /// the voice memo request can be picked up after loading.
        /// </summary>
        private static bool _VoiceMemosActionIsPending = false;
        /// <summary>
        /// Uses the same read-once pattern as iTunesRecoverActionIsPending: true once after being
        /// set, then false.
        /// </summary>
        public static bool VoiceMemosActionIsPending
        {
            get
            {
                if (_VoiceMemosActionIsPending)
                {
                    _VoiceMemosActionIsPending = !_VoiceMemosActionIsPending;
                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// The cast requires fsi to be an IEDeviceRootFSI; any other type throws
        /// InvalidCastException before the stored root is updated.
        /// </summary>
        public override void SetCurrentParentFSI (IEFileSystemItem fsi)
        {
            var devRootFSI = (IEDeviceRootFSI) fsi;
            _currentDevRootFSI = devRootFSI;
            if (devRootFSI.IsIOSTypeDevice)
            {
                IDIDevice dev = devRootFSI.Device;
                string dev_name = dev.deviceName;
                // An empty serial number only produces a warning. The rest of the overview is
                // still filled from whatever the device returns.
                string serial = dev.CopyDeviceValue ("SerialNumber");
                if (System.String.IsNullOrEmpty (serial))
                {
                    MessageBox.Show (string.Format ("iExplorer was unable to connect to {0}.  This may have happened because the device is currently locked.  Please unlock the device and then reconnect it to your computer.", dev_name));
                }
                lbl_DeviceName.Content = dev_name;

                // Total capacity is unsigned but free capacity is signed. The free value is cast
                // to ulong when it is passed to the capacity bar below.
                ulong dev_total_space = dev.getTotalDeviceCapacity ();
                long dev_free_space = dev.getFreeDeviceCapacity ();

                // The info text is cleared before appending, so a repeated call replaces the lines
                // instead of adding a second set.
                tb_DeviceInfo.Inlines.Clear ();
                // The five properties appear in this order. Any that come back null or empty are
                // omitted by AppendPropertyToStringBuilder.
                AppendPropertyToStringBuilder ("Capacity", MPUtilities.getSizeAsString (dev_total_space));
                AppendPropertyToStringBuilder ("Software Version", dev.CopyDeviceValue ("ProductVersion"));
                AppendPropertyToStringBuilder ("Firmware Version", dev.CopyDeviceValue ("FirmwareVersion"));
                AppendPropertyToStringBuilder ("Serial Number", dev.CopyDeviceValue ("SerialNumber"));
                AppendPropertyToStringBuilder ("Phone Number", dev.CopyDeviceValue ("PhoneNumber"));
                this.iEDeviceCapacityBar1.SetCapacity (dev_total_space, (ulong) dev_free_space);

                // The image comes from the device's own URI, unlike the fixed resource used in the
                // non-iOS branch.
                img_DeviceImage.Source = new BitmapImage (dev.DeviceImageUri);

                // From here each button item is fetched from the manager by type and its button
                // enabled. Voicemail follows DeviceHasPhone. Root is first set to true but is
                // assigned again at the end to IsAFC2Available, and that last assignment is the
                // state it keeps. This first Apps lookup sets nothing; Apps is enabled further
                // down.
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Apps, this, _deviceOverviewButtonManager);

                // Enable the Root button
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Root, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Enable messages
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Messages, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Enable Voice Mail
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Voicemail, this, _deviceOverviewButtonManager).button1.IsEnabled = devRootFSI.Device.DeviceHasPhone;

                // Enable CallHistory
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.CallHistory, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Enable Notes
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Notes, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Enable Backups
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Backups, this, _deviceOverviewButtonManager).button1.IsEnabled = true; ;

                // Enable Apps
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Apps, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Enable Contacts
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Contacts, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Enable Calendar
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Calendar, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Enable Bookmarks
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Bookmarks, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Enable Awesome Docs
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.AwesomeFilesDocs, this, _deviceOverviewButtonManager).button1.IsEnabled = true;
                
                // Enable Documents
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Documents, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Enable Voice Memos
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.VoiceMemos, this, _deviceOverviewButtonManager).button1.IsEnabled = true;

                // Init root button
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Root, this, _deviceOverviewButtonManager).button1.IsEnabled = devRootFSI.IsAFC2Available;
            }
            else
            {
                // The non-iOS branch takes the name from DisplayName and the sizes from the root
                // item's drive info. Only a Capacity line goes into the info text.
                lbl_DeviceName.Content = devRootFSI.DisplayName;
                tb_DeviceInfo.Inlines.Clear ();
                // TotalSize is cast to ulong for both the size text and the capacity bar, along
                // with TotalFreeSpace on the next line.
                AppendPropertyToStringBuilder ("Capacity", MPUtilities.getSizeAsString ((ulong)devRootFSI._driveInfo.TotalSize));
                iEDeviceCapacityBar1.SetCapacity ((ulong) devRootFSI._driveInfo.TotalSize, (ulong) devRootFSI._driveInfo.TotalFreeSpace);
                // This branch uses a fixed packaged image resource instead of an image supplied by
                // the device.
                img_DeviceImage.Source = new BitmapImage (new Uri ("/iExplorer;component/Images/DeviceOverviewUI/iPodClassic.png", UriKind.RelativeOrAbsolute));

                // Init button manager
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Root, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                // Every button type that the iOS branch enables is disabled here. Types that
                // neither branch touches, such as MediaFolder, Music, PhotosAndVideo, Safari and
                // MountDevice, keep whatever state the manager gave them.
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Messages, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Voicemail, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Notes, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Calendar, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Backups, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Apps, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Contacts, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.CallHistory, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Bookmarks, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.AwesomeFilesDocs, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.Documents, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
                IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.VoiceMemos, this, _deviceOverviewButtonManager).button1.IsEnabled = false;
            }

            // Runs for both branches: AutoTransfer is enabled only when no auto transfer is in
            // progress. The flag is read at this moment only, so this method does not update the
            // button when the flag changes later.
            IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem (IEOverViewButtonType.AutoTransfer, this, _deviceOverviewButtonManager).button1.IsEnabled = IEDeviceDatabaseManager.AutoTransferInProgress == false;
        }

        /// <summary>
        /// Maps a button type to navigation. Most cases select a folder item on the active main
        /// window and mark it expanded in the navbar. A few cases show a dialog or message instead,
        /// and types with no case do nothing.
        /// </summary>
        public void deviceOverviewButtonPressed (IEOverViewButtonType btnType)
        {
            switch (btnType)
            {
                case IEOverViewButtonType.Apps:
                    // The folder is selected first and then expanded in the navbar; the Backups,
                    // MediaLibrary, Photos and Bookmarks cases follow the same pattern.
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIApps;
                    this._currentDevRootFSI.FSIApps.IsExpandedInNavbar = true;
                    break;
                case IEOverViewButtonType.AutoTransfer:
                    // The one-shot flag is raised before the media library is selected, so code
                    // that reacts to that selection can read iTunesRecoverActionIsPending once.
                    _iTunesRecoverActionIsPending = true;
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIMediaLibrary;
                    this._currentDevRootFSI.FSIMediaLibrary.IsExpandedInNavbar = true;
                    break;
                case IEOverViewButtonType.AwesomeFilesDocs:

                    // If the device root has no apps item, this case does nothing at all and shows
                    // no message.
                    if (this._currentDevRootFSI.FSIApps != null)
                    {
                        // The apps children are refreshed before FSIAwesomeFilesDocuments is read,
                        // so the lookup reflects the current app list rather than a stale one.
                        this._currentDevRootFSI.FSIApps.RefreshChildren ();

                        IEDevicePathFSI awesomeDocsFolder = this._currentDevRootFSI.FSIApps.FSIAwesomeFilesDocuments;
                        if (awesomeDocsFolder != null)
                        {
                            // Each level from the apps item down to the documents folder is
                            // expanded before selection, so the selected folder is reachable in
                            // the navbar.
                            this._currentDevRootFSI.FSIApps.IsExpandedInNavbar = true;
                            this._currentDevRootFSI.FSIApps.FSIAwesomeFilesRoot.IsExpandedInNavbar = true;
                            this._currentDevRootFSI.FSIApps.FSIAwesomeFilesDocuments.IsExpandedInNavbar = true;
                            IEMainWindow.ActiveWindow.SelectedFSIDirectory = awesomeDocsFolder;
                        }
                        else
                        {
                            // The dialog offers OK or Cancel; only OK leads to opening the web
                            // page, and Cancel just returns.
                            MessageBoxResult res = MessageBox.Show ("The app iExplorer Mobile was not detected on your device and is required for accessing this directory.  iExplorer Mobile is the easiest way to access documents directly on your device while you're on the go.  Would you like to get iExplorer Mobile now?", "iExplorer Mobile Not Found", MessageBoxButton.OKCancel, MessageBoxImage.Question);
                            if (res == MessageBoxResult.OK)
                            {
                                MPUtilities.OpenWebpageURL ("https://itunes.apple.com/us/app/iexplorer-mobile-formerly/id415437381");
                            }
                        }
                    }

                    break;
                case IEOverViewButtonType.Backups:
                    // Backups selects the backup item itself and expands it. The cases that follow
                    // select sub-items of the backup without expanding anything.
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIBackup;
                    this._currentDevRootFSI.FSIBackup.IsExpandedInNavbar = true;
                    break;
                case IEOverViewButtonType.Calendar:
                    // Calendar, CallHistory, Contacts, Messages, Notes, Safari and Voicemail all
                    // resolve to named children of FSIBackup.
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIBackup.fsi_Calendar;
                    break;
                case IEOverViewButtonType.CallHistory:
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIBackup.fsi_CallHistory;
                    break;
                case IEOverViewButtonType.Contacts:
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIBackup.fsi_AddressBook;
                    break;
                case IEOverViewButtonType.Documents:

                    // The Documents item may be null. In that case a message replaces the
                    // navigation.
                    IEFileSystemItem documentsFolder = this._currentDevRootFSI.FSIDocuments;
                    if (documentsFolder != null)
                    {
                        // The media item is expanded rather than the documents item itself before
                        // the documents item is selected.
                        this._currentDevRootFSI.FSIMedia.IsExpandedInNavbar = true;
                        IEMainWindow.ActiveWindow.SelectedFSIDirectory = documentsFolder;
                    }
                    else
                    {
                        MessageBox.Show ("The Documents folder on this device was unable to be found or created.", "Documents", MessageBoxButton.OK);
                    }

                    break;
                case IEOverViewButtonType.MediaFolder:
                    // Navigation to the media folder happens directly only once the saved setting
                    // shows that its warning was accepted. Otherwise a modal warning dialog opens,
                    // given this control and a source tag that marks a media folder click.
                    if (Properties.Settings.Default.AcceptedMediaFolderWarning)
                    {
                        IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIMedia;
                        this._currentDevRootFSI.FSIMedia.IsExpandedInNavbar = true;
                    }
                    else
                    {
                        // ShowDialog blocks until the dialog closes, and nothing in this case
                        // navigates afterwards.
                        IEMediaFolderWarningDialog infoWindow = new IEMediaFolderWarningDialog (this, IEMediaFolderWarningDialog.IEMediaFolderWarningDialogSource.MediaFolderClicked);
                        infoWindow.ShowDialog ();
                    }
                    break;
                case IEOverViewButtonType.Messages:
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIBackup.fsi_SMS;
                    break;
                case IEOverViewButtonType.MountDevice:
                    // This case only explains how mounting works; it does not navigate anywhere.
                    MessageBox.Show ("In iExplorer, you can mount almost any directory on your iDevice into Windows Explorer.  Simply right-click the directory you want in iExplorer and select \"Mount as Disk\"", "Disk Mounting", MessageBoxButton.OK);
                    break;
                case IEOverViewButtonType.Music:
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIMediaLibrary;
                    this._currentDevRootFSI.FSIMediaLibrary.IsExpandedInNavbar = true;
                    break;
                case IEOverViewButtonType.Notes:
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIBackup.fsi_Notes;
                    break;
                case IEOverViewButtonType.PhotosAndVideo:
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIPhotosRoot;
                    this._currentDevRootFSI.FSIPhotosRoot.IsExpandedInNavbar = true;
                    break;
                case IEOverViewButtonType.Safari:
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIBackup.fsi_Safari;
                    break;
                case IEOverViewButtonType.Voicemail:
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIBackup.fsi_Voicemail;
                    break;
                case IEOverViewButtonType.VoiceMemos:
                    // If the media library's children are not fully loaded, the request is
                    // deferred. The flag is set and the library is selected and expanded, so the
                    // playlist can be looked up later through VoiceMemosActionIsPending.
                    if (this._currentDevRootFSI.FSIMediaLibrary._childrenAreLoaded != IEFSIChildrenLoadingStatus.Loaded)
                    {
                        IEDeviceOverviewControl._VoiceMemosActionIsPending = true;
                        IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIMediaLibrary;
                        this._currentDevRootFSI.FSIMediaLibrary.IsExpandedInNavbar = true;
                    }
                    else
                    {
                        // Once the library is loaded, the voice memos playlist is looked up
                        // directly; a null result means no such playlist exists.
                        var vmPlaylist = this._currentDevRootFSI.FSIMediaLibrary.FSIVoiceMemosPlaylist;
                        if (vmPlaylist != null)
                        {
                            this._currentDevRootFSI.FSIMediaLibrary.IsExpandedInNavbar = true;
                            IEMainWindow.ActiveWindow.SelectedFSIDirectory = vmPlaylist;
                        }
                        else
                        {
                            // The message is shown through the main window's dispatcher with
                            // Invoke, which runs synchronously and waits until the box is closed.
                            IEMainWindow.ActiveWindow.Dispatcher.Invoke (new Action (() =>
                            {
                                MessageBox.Show ("No voice memos were found on this device.");
                            }));
                        }
                    }

                    break;
                case IEOverViewButtonType.Root:
                    // Works like the MediaFolder case, but with its own accepted-warning setting
                    // and a source tag that marks a root folder click.
                    if (Properties.Settings.Default.AcceptedRootFolderWarning)
                    {
                        IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIJailbreakRoot;
                        this._currentDevRootFSI.FSIJailbreakRoot.IsExpandedInNavbar = true;
                    }
                    else
                    {
                        IEMediaFolderWarningDialog infoWindow = new IEMediaFolderWarningDialog (this, IEMediaFolderWarningDialog.IEMediaFolderWarningDialogSource.RootFolderClicked);
                        infoWindow.ShowDialog ();
                    }
                    break;
                case IEOverViewButtonType.Bookmarks:
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = this._currentDevRootFSI.FSIBookmarks;
                    this._currentDevRootFSI.FSIBookmarks.IsExpandedInNavbar = true;
                    break;
                // Any other button type falls through here with no effect.
                default:
                    break;
            }
        }
    }
}
