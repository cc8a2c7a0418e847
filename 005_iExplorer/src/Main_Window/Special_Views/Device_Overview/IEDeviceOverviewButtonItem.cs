/*
 * A WPF user control for one button on the device overview screen, with static switch tables that
 * turn a button type into its category, label text, rollover text and icon. The private
 * constructor fills the label, name and icon from the type. GetIEDeviceOverviewButtonItem uses the
 * manager's buttonList as a cache keyed by type: it returns the stored item for a type or builds
 * and stores a new one. Clicks and mouse enter/leave events all go back through the parent
 * overview control captured at construction, either to its button handler or to its button
 * manager's rollover display.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using iExplorer.Utilities;

namespace iExplorer.Main_Window.Special_Views.Device_Overview
{
    public partial class IEDeviceOverviewButtonItem : UserControl
    {        
        /// <summary>
        /// Set once in the constructor. The factory compares this field to find a cached item, and
        /// the click and rollover code report or look up text by it.
        /// </summary>
        public IEOverViewButtonType _btnType;        
        List<IEDeviceOverviewButtonItem> buttonList = new List<IEDeviceOverviewButtonItem>();
        /// <summary>
        /// Parent control captured when the item is first built. The click and mouse handlers go
        /// through it, and through its _deviceOverviewButtonManager, so both must be set before the
        /// user interacts with the button.
        /// </summary>
        IEDeviceOverviewControl _parentDeviceOverviewControl;
        /// <summary>
        /// Backing store for RolloverLabel; within this file the value is only stored and returned,
        /// never read for display.
        /// </summary>
        TextBlock _rolloverLabel;

        // Static methods

        /// <summary>
        /// Returns the associtaed button category with a given button category enum entry.
        /// </summary>
        /// <param name="btnType"></param>
        /// <returns></returns>
        public static IEOverviewButtonCategory ButtonCategoryWithType(IEOverViewButtonType btnType)
        {
            // The default branch covers every type not listed, so this starting value is always
            // overwritten. For example, Music gives Media, Root gives FileBrowsing, and an enum
            // value with no case gives Unknown.
            IEOverviewButtonCategory retCat = IEOverviewButtonCategory.Data;
            switch (btnType)
            {
                // Stacked case labels share one assignment, so adding a type to a category means
                // adding one label to the right group.
                case IEOverViewButtonType.Music:
                case IEOverViewButtonType.AutoTransfer:
                case IEOverViewButtonType.PhotosAndVideo:
                case IEOverViewButtonType.VoiceMemos:
                    retCat = IEOverviewButtonCategory.Media;
                    break;
                case IEOverViewButtonType.Messages:
                case IEOverViewButtonType.Voicemail:
                case IEOverViewButtonType.Contacts:
                case IEOverViewButtonType.CallHistory:
                case IEOverViewButtonType.Notes:
                case IEOverViewButtonType.Safari:
                case IEOverViewButtonType.Calendar:
                    retCat = IEOverviewButtonCategory.Data;
                    break;
                case IEOverViewButtonType.AwesomeFilesDocs:
                case IEOverViewButtonType.Documents:
                case IEOverViewButtonType.MediaFolder:
                case IEOverViewButtonType.Apps:
                case IEOverViewButtonType.Backups:
                case IEOverViewButtonType.MountDevice:
                case IEOverViewButtonType.Root:
                case IEOverViewButtonType.Bookmarks:
                    retCat = IEOverviewButtonCategory.FileBrowsing;
                    break;
                default:
                    retCat = IEOverviewButtonCategory.Unknown;
                    break;
            }
            return retCat;
        }

        /// <summary>
        /// Returns button text with button type.
        /// </summary>
        /// <param name="btnType"></param>
        /// <returns></returns>
        private static string ButtonTextWithType(IEOverViewButtonType btnType)
        {
            // Same switch pattern as the category lookup, but this yields the caption put into
            // lbl_buttonText. Any type without a case shows the caption "Unknown".
            String retValue = "";
            switch (btnType)
            {
                case IEOverViewButtonType.Apps:
                    retValue = "Apps";
                    break;
                case IEOverViewButtonType.AutoTransfer:
                    retValue = "Auto Transfer";
                    break;
                case IEOverViewButtonType.AwesomeFilesDocs:
                    // The caption for AwesomeFilesDocs does not follow the enum name. Change the
                    // caption here, not the enum, if the label must change.
                    retValue = "iExplorer Mobile";
                    break;
                case IEOverViewButtonType.Backups:
                    retValue = "Backups";
                    break;
                case IEOverViewButtonType.Calendar:
                    retValue = "Calendar";
                    break;
                case IEOverViewButtonType.CallHistory:
                    retValue = "Call History";
                    break;
                case IEOverViewButtonType.Contacts:
                    retValue = "Contacts";
                    break;
                case IEOverViewButtonType.Documents:
                    retValue = "Documents";
                    break;
                case IEOverViewButtonType.MediaFolder:
                    retValue = "Media Folder";
                    break;
                case IEOverViewButtonType.Messages:
                    retValue = "Messages";
                    break;
                case IEOverViewButtonType.MountDevice:
                    retValue = "Mount Device";
                    break;
                case IEOverViewButtonType.Music:
                    retValue = "Music";
                    break;
                case IEOverViewButtonType.Notes:
                    retValue = "Notes";
                    break;
                case IEOverViewButtonType.PhotosAndVideo:
                    retValue = "Photos & Video";
                    break;
                case IEOverViewButtonType.Safari:
                    retValue = "Safari";
                    break;
                case IEOverViewButtonType.Voicemail:
                    retValue = "Voicemail";
                    break;
                case IEOverViewButtonType.VoiceMemos:
                    retValue = "Voice Memos";
                    break;
                case IEOverViewButtonType.Root:
                    retValue = "Root";
                    break;
                case IEOverViewButtonType.Bookmarks:
                    retValue = "Bookmarks";
                    break;
                default:
                    retValue = "Unknown";
                    break;
            }
            return retValue;
        }

        /// <summary>
        /// Returns the rollover text for the button.
        /// </summary>
        /// <returns></returns>
        public String RolloverText
        {
            // Computed from _btnType on every read rather than cached, so it always matches the
            // button's type.
            get { return IEDeviceOverviewButtonItem.RolloverTextWithType(this._btnType); }
        }

        /// <summary>
        /// Returns the rollover tet label.
        /// </summary>
        public TextBlock RolloverLabel
        {
            get { return _rolloverLabel; }
            set { _rolloverLabel = value; }
        }

        /// <summary>
        /// Returns rollover text with button type.
        /// </summary>
        /// <param name="btnType"></param>
        /// <returns></returns>
        private static String RolloverTextWithType(IEOverViewButtonType btnType)
        {
            // A type with no case here gets "Unknown", the same string as the caption fallback. A
            // new button type needs an entry in this switch, the caption switch, the image switch
            // and the category switch.
            String retValue = "";
            switch (btnType)
            {
                case IEOverViewButtonType.Apps:
                    retValue = "Browse and edit the files and folders contained in your device's app directories.";
                    break;
                case IEOverViewButtonType.AutoTransfer:
                    retValue = "Easily recover all songs, videos, playlists and other iTunes content from your device into iTunes.";
                    break;
                case IEOverViewButtonType.AwesomeFilesDocs:
                    retValue = "Transfer files to and from here to be able to access them directly on your device using Awesome Files.";
                    break;
                case IEOverViewButtonType.Backups:
                    retValue = "Browse the files and folders that are created in the iTunes device backup process.  (Read-only access)";
                    break;
                case IEOverViewButtonType.Calendar:
                    retValue = "Browse and export your device's calendar events.";
                    break;
                case IEOverViewButtonType.CallHistory:
                    retValue = "Browse and export your device's call history events.";
                    break;
                case IEOverViewButtonType.Contacts:
                    retValue = "Browse and export your device's address book.";
                    break;
                case IEOverViewButtonType.Documents:
                    retValue = "You can safely copy and save files and folders into this directory.";
                    break;
                case IEOverViewButtonType.MediaFolder:
                    retValue = "This directory contains your photos and other system files on your device.  We strongly advise against making changes within this directory as it contains system files that are critical to your device.";
                    break;
                case IEOverViewButtonType.Messages:
                    retValue = "View and export your device's text messages.";
                    break;
                case IEOverViewButtonType.MountDevice:
                    retValue = "Mount your device into Windows Explorer so files and folders can be accessed.";
                    break;
                case IEOverViewButtonType.Music:
                    retValue = "Browse, play and transfer individual songs, playlists, videos, podcasts and ringtones on your device.";
                    break;
                case IEOverViewButtonType.Notes:
                    retValue = "View and export your device's notes.";
                    break;
                case IEOverViewButtonType.PhotosAndVideo:
                    retValue = "View and export the photos and videos that you've captured using the device or synced to it from iTunes.";
                    break;
                case IEOverViewButtonType.Safari:
                    retValue = "View and export your device's Safari browser history and bookmarks.";
                    break;
                case IEOverViewButtonType.Voicemail:
                    retValue = "Preview, export and archive your device's voicemails.";
                    break;
                case IEOverViewButtonType.VoiceMemos:
                    retValue = "Preview and export voice memos that you've recorded onto your device.";
                    break;
                case IEOverViewButtonType.Root:
                    retValue = "Access and edit all of files and folders on your device from its real root (top-most directory).  Requires jailbroken device.  Advanced users only please.";
                    break;
                case IEOverViewButtonType.Bookmarks:
                    retValue = "View and save links to your favorite directories on your device here.";
                    break;
                default:
                    retValue = "Unknown";
                    break;
            }
            return retValue;
        }

        /// <summary>
        /// Returns proper image with button type.
        /// </summary>
        /// <param name="btnType"></param>
        /// <returns></returns>
        BitmapImage imageWithButtonType(IEOverViewButtonType btnType)
        {
            // Only the middle part of the file name is chosen here. The folder, the "icon-" prefix
            // and the ".png" extension are added below.
            String imageName = "";

            switch (btnType)
            {
                case IEOverViewButtonType.Apps:
                    imageName = "apps";
                    break;
                case IEOverViewButtonType.AutoTransfer:
                    imageName = "itunes";
                    break;
                case IEOverViewButtonType.AwesomeFilesDocs:
                    imageName = "awesomefiles32";
                    break;
                case IEOverViewButtonType.Backups:
                    imageName = "backups";
                    break;
                case IEOverViewButtonType.Calendar:
                    imageName = "calendar";
                    break;
                case IEOverViewButtonType.CallHistory:
                    imageName = "clock";
                    break;
                case IEOverViewButtonType.Contacts:
                    imageName = "user";
                    break;
                case IEOverViewButtonType.Documents:
                    imageName = "documents";
                    break;
                case IEOverViewButtonType.MediaFolder:
                    imageName = "house";
                    break;
                case IEOverViewButtonType.Messages:
                    imageName = "chat";
                    break;
                case IEOverViewButtonType.MountDevice:
                    imageName = "mount";
                    break;
                case IEOverViewButtonType.Music:
                    imageName = "music";
                    break;
                case IEOverViewButtonType.Notes:
                    imageName = "notes";
                    break;
                case IEOverViewButtonType.PhotosAndVideo:
                    imageName = "photo";
                    break;
                case IEOverViewButtonType.Safari:
                    imageName = "safari";
                    break;
                case IEOverViewButtonType.Voicemail:
                    imageName = "voicemail";
                    break;
                case IEOverViewButtonType.VoiceMemos:
                    imageName = "voicememos";
                    break;
                case IEOverViewButtonType.Root:
                    imageName = "rootfolder";
                    break;
                case IEOverViewButtonType.Bookmarks:
                    imageName = "star";
                    break;
                default:
                    // In C# a null string concatenates as empty, so an unlisted type requests
                    // "/Images/DeviceOverviewIcons/icon-.png" rather than failing during
                    // concatenation.
                    imageName = null;
                    break;
            }
            // Worked example: CallHistory picks "clock", giving
            // "/Images/DeviceOverviewIcons/icon-clock.png". Any failure to load it surfaces as an
            // exception that the constructor catches.
            BitmapImage bi = MPUtilities.GetBitmapImageFromFilename("/Images/DeviceOverviewIcons/icon-" + imageName + ".png");
            return bi;
        }

        // Public methods

        /// <summary>
        /// Creates a button item for the given button type and parent overview control.
        /// </summary>
        /// <param name="btnType"></param>
        /// <param name="devOverviewCtrl"></param>
        private IEDeviceOverviewButtonItem(IEOverViewButtonType btnType, IEDeviceOverviewControl devOverviewCtrl)
        {
            // Must run first: it creates lbl_buttonText and img_icon from the markup, which the
            // following lines write to.
            InitializeComponent();
            _btnType = btnType;
            _parentDeviceOverviewControl = devOverviewCtrl;
            lbl_buttonText.Content = ButtonTextWithType(btnType);
            // The element name is "DOBI" followed by the numeric enum value; for an enum value of
            // 3 the name is "DOBI3". While the manager's cache holds one item per type, no two
            // items get the same name.
            this.Name = String.Format("DOBI{0}", ((int)btnType).ToString());
            // Any exception from loading the icon is swallowed, so the button still appears with
            // its caption but no image instead of failing to construct.
            try { this.img_icon.Source = this.imageWithButtonType(btnType); }
            catch (Exception) { }
        }

        /// <summary>
        /// Returns a shared device overview button item object and populate it with button type.  Will create
        /// a new object or return an existing IEDeviceOverviewButtonItem object tied to the overview object
        /// in the IEDeviceOverviewButtonManager object that you pass in.
        /// </summary>
        /// <param name="btnType"></param>
        /// <param name="devOverviewCtrl"></param>
        /// <param name="btnManager"></param>
        public static IEDeviceOverviewButtonItem GetIEDeviceOverviewButtonItem(IEOverViewButtonType btnType, IEDeviceOverviewControl devOverviewCtrl, IEDeviceOverviewButtonManager btnManager)
        {
            // Starts null so the check below can tell whether any cached item matched.
            IEDeviceOverviewButtonItem item = null;
            // The loop does not stop at the first match, so if the list ever held two items of the
            // same type the later one would be returned.
            foreach (IEDeviceOverviewButtonItem i in btnManager.buttonList)
            {
                if (i._btnType == btnType)
                {
                    // A reused item keeps the parent control it was built with; the
                    // devOverviewCtrl passed to this call is ignored in that case.
                    item = i;
                }
            }
            if (item == null)
            {
                // The new item is stored in the manager's list, so later calls with the same type
                // and manager get this same instance back.
                item = new IEDeviceOverviewButtonItem(btnType, devOverviewCtrl);
                btnManager.buttonList.Add(item);
            }
            return item;
        }

        private void button1_Click(object sender, RoutedEventArgs e)
        {
            // Reports only the button's type; the parent control decides what that type opens.
            _parentDeviceOverviewControl.deviceOverviewButtonPressed(this._btnType);
        }

        /// <summary>
        /// Shows the rollover text for this button.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UserControl_MouseEnter(object sender, MouseEventArgs e)
        {
            // Passing true asks the manager to show the rollover text for this item. The manager,
            // reached through the parent control, decides where and how the text is shown.
            this._parentDeviceOverviewControl._deviceOverviewButtonManager.displayRolloverTextForButton(this, true);
        }

        /// <summary>
        /// Hides the rollover text for this button.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UserControl_MouseLeave(object sender, MouseEventArgs e)
        {
            // The same call with false, so the text shown on entry is hidden when the pointer
            // leaves this button.
            this._parentDeviceOverviewControl._deviceOverviewButtonManager.displayRolloverTextForButton(this, false);
        }

    }
}
