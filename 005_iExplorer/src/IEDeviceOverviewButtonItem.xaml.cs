/*
 * Draws one tile of the device overview for a single IEOverViewButtonType and passes clicks on it
 * to the owning IEDeviceOverviewControl. Every visible value is looked up from that type on each
 * read through switch tables: category, title, rollover text, background colour and icon.
 * IconPackObject tries a Material icon first, then FontAwesome, then a bundled PNG. Static lookups
 * return the same text, colour or icon for a type without building a tile. RolloverLabel is the
 * only stored display state and the only property that raises PropertyChanged here.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.ComponentModel;
using iExplorer.Utilities;
using System.Windows.Input;
using MahApps.Metro.IconPacks;
using System.Windows.Media;
using System.Windows;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEDeviceOverviewButtonItem.xaml
    /// </summary>
    public partial class IEDeviceOverviewButtonItem : UserControl, INotifyPropertyChanged
    {
       /// <summary>
       /// Get-only and assigned once in the constructor. The type never changes, so none of the
       /// computed properties below raise change notifications.
       /// </summary>
       public IEOverViewButtonType BtnType { get; }
       public IEDeviceOverviewControl parentDeviceOverviewControl { get; }
        /// <summary>
        /// Reads through the parent every time, so it returns whatever manager the parent holds at
        /// that moment. A null parent makes this read fail.
        /// </summary>
        private IEDeviceOverviewButtonManager btnManager
        {
            get
            {
                return parentDeviceOverviewControl.deviceOverviewButtonManager;
            }
        }



        public IEOverviewButtonCategory ButtonCategoryWithType
        {
            get
            {
                // Every path through the switch assigns again, so this starting value never
                // survives. Four types map to Media, eight to Data and seven to FileBrowsing. Any
                // other value, such as an integer cast to the enum, maps to Unknown.
                IEOverviewButtonCategory category = IEOverviewButtonCategory.Data;
                switch (BtnType)
                {
                    case IEOverViewButtonType.Music:
                    case IEOverViewButtonType.AutoTransfer:
                    case IEOverViewButtonType.PhotosAndVideo:
                    case IEOverViewButtonType.VoiceMemos:
                        category = IEOverviewButtonCategory.Media;
                        break;
                    case IEOverViewButtonType.Messages:
                    case IEOverViewButtonType.Voicemail:
                    case IEOverViewButtonType.Contacts:
                    case IEOverViewButtonType.CallHistory:
                    case IEOverViewButtonType.Notes:
                    case IEOverViewButtonType.Safari:
                    case IEOverViewButtonType.Calendar:
                    case IEOverViewButtonType.Backups:
                        category = IEOverviewButtonCategory.Data;
                        break;
                    case IEOverViewButtonType.Documents:
                    case IEOverViewButtonType.MediaFolder:
                    case IEOverViewButtonType.Apps:
                    case IEOverViewButtonType.BackupExplorer:
                    case IEOverViewButtonType.MountDevice:
                    case IEOverViewButtonType.Root:
                    case IEOverViewButtonType.Bookmarks:
                        category = IEOverviewButtonCategory.FileBrowsing;
                        break;
                    default:
                        category = IEOverviewButtonCategory.Unknown;
                        break;
                }
                return category;
            }
        }

        public string ButtonText
        {
            get
            {
                // Returns exactly what ButtonTextWithType returns for the same type, case by case.
                // A title changed in one table has to be changed in the other to keep them
                // matching.
                switch (BtnType)
                {
                    case IEOverViewButtonType.Apps:
                        return "Apps";
                    case IEOverViewButtonType.AutoTransfer:
                        return "Auto Transfer";
                    case IEOverViewButtonType.Backups:
                        return "Backup Overview";
                    case IEOverViewButtonType.BackupExplorer:
                        return "Backup Explorer";
                    case IEOverViewButtonType.Calendar:
                        return "Calendar";
                    case IEOverViewButtonType.CallHistory:
                        return "Call History";
                    case IEOverViewButtonType.Contacts:
                        return "Contacts";
                    case IEOverViewButtonType.Documents:
                        return "Documents";
                    case IEOverViewButtonType.MediaFolder:
                        return "Media Folder";
                    case IEOverViewButtonType.Messages:
                        return "Messages";
                    case IEOverViewButtonType.MountDevice:
                        return "Mount Device";
                    case IEOverViewButtonType.Music:
                        return "Music";
                    case IEOverViewButtonType.Notes:
                        return "Notes";
                    case IEOverViewButtonType.PhotosAndVideo:
                        return "Photos & Video";
                    case IEOverViewButtonType.Safari:
                        return "Safari";
                    case IEOverViewButtonType.Voicemail:
                        return "Voicemail";
                    case IEOverViewButtonType.VoiceMemos:
                        return "Voice Memos";
                    case IEOverViewButtonType.Root:
                        return "Root";
                    case IEOverViewButtonType.Bookmarks:
                        return "Bookmarks";
                    default:
                        return "Unknown";
                }
            }
        }

        /// <summary>
        /// Static form of the title lookup for callers that have only a type. Unlisted values give
        /// "Unknown".
        /// </summary>
        public static string ButtonTextWithType(IEOverViewButtonType btnType)
        {
            switch (btnType)
            {
                case IEOverViewButtonType.Apps:
                    return "Apps";
                case IEOverViewButtonType.AutoTransfer:
                    return "Auto Transfer";
                case IEOverViewButtonType.Backups:
                    return "Backup Overview";
                case IEOverViewButtonType.BackupExplorer:
                    return "Backup Explorer";
                case IEOverViewButtonType.Calendar:
                    return "Calendar";
                case IEOverViewButtonType.CallHistory:
                    return "Call History";
                case IEOverViewButtonType.Contacts:
                    return "Contacts";
                case IEOverViewButtonType.Documents:
                    return "Documents";
                case IEOverViewButtonType.MediaFolder:
                    return "Media Folder";
                case IEOverViewButtonType.Messages:
                    return "Messages";
                case IEOverViewButtonType.MountDevice:
                    return "Mount Device";
                case IEOverViewButtonType.Music:
                    return "Music";
                case IEOverViewButtonType.Notes:
                    return "Notes";
                case IEOverViewButtonType.PhotosAndVideo:
                    return "Photos & Video";
                case IEOverViewButtonType.Safari:
                    return "Safari";
                case IEOverViewButtonType.Voicemail:
                    return "Voicemail";
                case IEOverViewButtonType.VoiceMemos:
                    return "Voice Memos";
                case IEOverViewButtonType.Root:
                    return "Root";
                case IEOverViewButtonType.Bookmarks:
                    return "Bookmarks";
                default:
                    return "Unknown";
            }
        }



        /// <summary>
        /// Backing field for RolloverLabel. This class never assigns it, so it stays null until
        /// outside code sets the property.
        /// </summary>
        TextBlock rleb;
        public TextBlock RolloverLabel
        {
            get
            {
                return rleb;
            }
            set
            {
                // TextBlock equality compares references. Assigning the same TextBlock again
                // raises nothing; a different one raises RolloverLabel.
                if (object.Equals(rleb, value)) return;
                rleb = value;
                OnPropertyChanged("RolloverLabel");
            }
        }


        public string RolloverText
        {
            get
            {
                // Delegates to the static table, so instance and static callers get the same text.
                return RolloverTextWithType(BtnType);

            }
        }


        public static string RolloverTextWithType(IEOverViewButtonType btnType)
        {
            switch (btnType)
            {
                case IEOverViewButtonType.Apps:
                    return "Browse and edit the files and folders contained in your device's app directories.";
                case IEOverViewButtonType.AutoTransfer:
                    return "Easily recover all songs, videos, playlists and other iTunes content from your device into iTunes.";
                case IEOverViewButtonType.Backups:
                    return "Backup Overview";
                case IEOverViewButtonType.BackupExplorer:
                    return "Browse the files and folders that are created in the iTunes device backup process.  (Read-only access)";
                case IEOverViewButtonType.Calendar:
                    return "Browse and export your device's calendar events.";
                case IEOverViewButtonType.CallHistory:
                    return "Browse and export your device's call history events.";
                case IEOverViewButtonType.Contacts:
                    return "Browse and export your device's address book.";
                case IEOverViewButtonType.Documents:
                    return "You can safely copy and save files and folders into this directory.";
                case IEOverViewButtonType.MediaFolder:
                    return "This directory contains your photos and other system files on your device.  We strongly advise against making changes within this directory as it contains system files that are critical to your device.";
                case IEOverViewButtonType.Messages:
                    return "View and export your device's text messages.";
                case IEOverViewButtonType.MountDevice:
                    return "Mount your device into Windows Explorer so files and folders can be accessed.";
                case IEOverViewButtonType.Music:
                    return "Browse, play and transfer individual songs, playlists, videos, podcasts and ringtones on your device.";
                case IEOverViewButtonType.Notes:
                    return "View and export your device's notes.";
                case IEOverViewButtonType.PhotosAndVideo:
                    return "View and export the photos and videos that you've captured using the device or synced to it from iTunes.";
                case IEOverViewButtonType.Safari:
                    return "View and export your device's Safari browser history and bookmarks.";
                case IEOverViewButtonType.Voicemail:
                    return "Preview, export and archive your device's voicemails.";
                case IEOverViewButtonType.VoiceMemos:
                    return "Preview and export voice memos that you've recorded onto your device.";
                case IEOverViewButtonType.Root:
                    return "Access and edit all of files and folders on your device from its real root (top-most directory).  Requires jailbroken device.  Advanced users only please.";
                case IEOverViewButtonType.Bookmarks:
                    return "View and save links to your favorite directories on your device here.";
                default:
                    return "Unknown";
            }
        }

        public System.Windows.Media.Brush BackgroundBrush
        {
            get
            {
                // Puts # in front of the hex string from BackgroundColorForBtnType, e.g. "008299"
                // becomes "#008299", and parses it with BrushConverter. A new brush is built on
                // every read. The as cast gives null instead of throwing if the result is not a
                // Brush.
                return new System.Windows.Media.BrushConverter().ConvertFrom("#" + BackgroundColorForBtnType(BtnType)) as System.Windows.Media.Brush;
            }
        }

        /// <summary>
        /// Several types share a value, e.g. Apps, MediaFolder and VoiceMemos. BackupExplorer has
        /// no case and takes the default, which equals the Contacts and Safari entries.
        /// </summary>
        public static string BackgroundColorForBtnType(IEOverViewButtonType btnType)
        {
            switch (btnType)
            {
                case IEOverViewButtonType.Apps:
                    return "008299";
                case IEOverViewButtonType.AutoTransfer:
                    return "2672EC";
                case IEOverViewButtonType.Backups:
                    return "5133AB";
                case IEOverViewButtonType.Calendar:
                    return "AC193D";
                case IEOverViewButtonType.CallHistory:
                    return "D24726";
                case IEOverViewButtonType.Contacts:
                    return "008A00";
                case IEOverViewButtonType.Documents:
                    return "094AB2";
                case IEOverViewButtonType.MediaFolder:
                    return "008299";
                case IEOverViewButtonType.Messages:
                    return "2672EC";
                case IEOverViewButtonType.MountDevice:
                    return "8C0095";
                case IEOverViewButtonType.Music:
                    return "5133AB";
                case IEOverViewButtonType.Notes:
                    return "AC193D";
                case IEOverViewButtonType.PhotosAndVideo:
                    return "D24726";
                case IEOverViewButtonType.Safari:
                    return "008A00";
                case IEOverViewButtonType.Voicemail:
                    return "094AB2";
                case IEOverViewButtonType.VoiceMemos:
                    return "008299";
                case IEOverViewButtonType.Root:
                    return "2672EC";
                case IEOverViewButtonType.Bookmarks:
                    return "8C0095";
                default:
                    return "008A00";
            }
        }


        /// <summary>
        /// Returns null for the six types that have a Material icon: Apps, AutoTransfer, Contacts,
        /// Documents, MediaFolder and Messages. Between this table and materialIconWithButtonType,
        /// every listed type, BackupExplorer included, gets an icon from one pack.
        /// </summary>
        public static PackIconFontAwesomeKind? faIconWithButtonType(IEOverViewButtonType btnType)
        {
            switch (btnType)
            {
                case IEOverViewButtonType.Apps:
                    return null;
                case IEOverViewButtonType.AutoTransfer:
                    return null;
                case IEOverViewButtonType.Backups:
                    return PackIconFontAwesomeKind.LevelUpAltSolid;
                case IEOverViewButtonType.BackupExplorer:
                    return PackIconFontAwesomeKind.CogsSolid;
                case IEOverViewButtonType.Calendar:
                    return PackIconFontAwesomeKind.CalendarAltSolid;
                case IEOverViewButtonType.CallHistory:
                    return PackIconFontAwesomeKind.PhoneSolid;
                case IEOverViewButtonType.Contacts:
                    return null;
                case IEOverViewButtonType.Documents:
                    return null;
                case IEOverViewButtonType.MediaFolder:
                    return null;
                case IEOverViewButtonType.Messages:
                    return null;
                case IEOverViewButtonType.MountDevice:
                    return PackIconFontAwesomeKind.SdCardSolid;
                case IEOverViewButtonType.Music:
                    return PackIconFontAwesomeKind.MusicSolid;
                case IEOverViewButtonType.Notes:
                    return PackIconFontAwesomeKind.StickyNoteSolid;
                case IEOverViewButtonType.PhotosAndVideo:
                    return PackIconFontAwesomeKind.ImagesSolid;
                case IEOverViewButtonType.Safari:
                    return PackIconFontAwesomeKind.CompassSolid;
                case IEOverViewButtonType.Voicemail:
                    return PackIconFontAwesomeKind.VoicemailSolid;
                case IEOverViewButtonType.VoiceMemos:
                    return PackIconFontAwesomeKind.MicrophoneAltSolid;
                case IEOverViewButtonType.Root:
                    return PackIconFontAwesomeKind.ExclamationTriangleSolid;
                case IEOverViewButtonType.Bookmarks:
                    return PackIconFontAwesomeKind.BookmarkRegular;
                default:
                    return null;
            }
        }

        /// <summary>
        /// IconPackObject checks this table first. Where both packs have an entry, as for
        /// CallHistory, Voicemail and VoiceMemos, the Material icon is the one used.
        /// </summary>
        public static PackIconMaterialKind? materialIconWithButtonType(IEOverViewButtonType btnType)
        {
            switch (btnType)
            {
                case IEOverViewButtonType.Apps:
                    return PackIconMaterialKind.Apps;
                case IEOverViewButtonType.AutoTransfer:
                    return PackIconMaterialKind.ZipBoxOutline;
                case IEOverViewButtonType.Backups:
                    return null;
                case IEOverViewButtonType.Calendar:
                    return null;
                case IEOverViewButtonType.CallHistory:
                    return PackIconMaterialKind.History;
                case IEOverViewButtonType.Contacts:
                    return PackIconMaterialKind.AccountBook;
                case IEOverViewButtonType.Documents:
                    return PackIconMaterialKind.FileDocument;
                case IEOverViewButtonType.MediaFolder:
                    return PackIconMaterialKind.Folder;
                case IEOverViewButtonType.Messages:
                    return PackIconMaterialKind.Message;
                case IEOverViewButtonType.MountDevice:
                    return null;
                case IEOverViewButtonType.Music:
                    return null;
                case IEOverViewButtonType.Notes:
                    return null;
                case IEOverViewButtonType.PhotosAndVideo:
                    return null;
                case IEOverViewButtonType.Safari:
                    return null;
                case IEOverViewButtonType.Voicemail:
                    return PackIconMaterialKind.Voicemail;
                case IEOverViewButtonType.VoiceMemos:
                    return PackIconMaterialKind.VoiceChat;
                case IEOverViewButtonType.Root:
                    return null;
                case IEOverViewButtonType.Bookmarks:
                    return null;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Loads the bundled PNG for the type on every read, with no caching.
        /// </summary>
        public ImageSource imageIcon
        {
            get
            {
                string btnImg = null;

                switch (BtnType)
                {
                    case IEOverViewButtonType.Apps:
                        btnImg = "apps";
                        break;
                    case IEOverViewButtonType.AutoTransfer:
                        btnImg = "autotransfer";
                        break;
                    case IEOverViewButtonType.Backups:
                        btnImg = "backups";
                        break;
                    case IEOverViewButtonType.Calendar:
                        btnImg = "calendar";
                        break;
                    case IEOverViewButtonType.CallHistory:
                        btnImg = "callhistory";
                        break;
                    case IEOverViewButtonType.Contacts:
                        btnImg = "contacts";
                        break;
                    case IEOverViewButtonType.Documents:
                        btnImg = "documentsfolder";
                        break;
                    case IEOverViewButtonType.MediaFolder:
                        btnImg = "mediafolder";
                        break;
                    case IEOverViewButtonType.Messages:
                        btnImg = "messages";
                        break;
                    case IEOverViewButtonType.MountDevice:
                        btnImg = "mount";
                        break;
                    case IEOverViewButtonType.Music:
                        btnImg = "music";
                        break;
                    case IEOverViewButtonType.Notes:
                        btnImg = "notes";
                        break;
                    case IEOverViewButtonType.PhotosAndVideo:
                        btnImg = "photos";
                        break;
                    case IEOverViewButtonType.Safari:
                        btnImg = "safari";
                        break;
                    case IEOverViewButtonType.Voicemail:
                        btnImg = "voicemail";
                        break;
                    case IEOverViewButtonType.VoiceMemos:
                        btnImg = "voicememos";
                        break;
                    case IEOverViewButtonType.Root:
                        btnImg = "rootfolder";
                        break;
                    case IEOverViewButtonType.Bookmarks:
                        btnImg = "bookmarks";
                        break;
                    default:
                        // Unlisted types, BackupExplorer among them, return null here without
                        // trying to load a file.
                        return null;
                }

                // Builds the resource path from the stem, e.g. Documents gives
                // "/Images/DeviceOverviewIcons/icon-documentsfolder.png". Stems do not always
                // match the enum names: PhotosAndVideo uses photos and MountDevice uses mount.
                return MPUtilities.GetBitmapImageFromFilename("/Images/DeviceOverviewIcons/icon-" + btnImg + ".png");
            }
        }


        public object IconPackObject
        {
            get
            {
                // A Material kind wins over a FontAwesome one. Both branches return a boxed enum,
                // because boxing a nullable that has a value stores the enum itself. So
                // IconPackObjectType reports the enum's own name, never Nullable.
                var _m = materialIconWithButtonType(BtnType);
                if (_m != null)
                    return _m.GetValueOrDefault();
                var _f = faIconWithButtonType(BtnType);
                if (_f != null)
                    return _f;

                // Reached only when neither pack has an icon. Every type imageIcon knows already
                // has one, so for such a value imageIcon also returns null and so does this
                // property.
                return imageIcon;
            }
        }
        public string IconPackObjectType
        {
            get
            {
                // Gives the runtime class name of the chosen icon, such as PackIconMaterialKind or
                // PackIconFontAwesomeKind.
                return IconPackObject.GetType().Name;
            }
        }



        List<IEDeviceOverviewButtonItem> buttonList = new List<IEDeviceOverviewButtonItem>();
        public IEDeviceOverviewButtonItem(IEOverViewButtonType btnType, IEDeviceOverviewControl parent)
        {
            // Parent and type are set before InitializeComponent, so anything read while the XAML
            // loads already sees them.
            parentDeviceOverviewControl = parent;
            BtnType = btnType;
            InitializeComponent();
            // Names the element from the enum's integer value, e.g. a type whose value is 3 gives
            // DOBI3. The letter prefix keeps it a valid element name, since a name cannot start
            // with a digit.
            this.Name = $"DOBI{(int)btnType}";

        }


        private void button1_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // The tile does no work of its own on a click; the parent receives the type and
            // decides what follows.
            parentDeviceOverviewControl.deviceOverviewButtonPressed(BtnType);
        }


        /// <summary>
        /// An explicit backing field lets the NonSerialized attribute apply to it, which keeps
        /// subscribers out of any serialization of the control.
        /// </summary>
        [field: NonSerialized]
        private PropertyChangedEventHandler _PropertyChanged;

        public event PropertyChangedEventHandler PropertyChanged
        {
            add { _PropertyChanged += value; }
            remove { _PropertyChanged -= value; }
        }

        public virtual void OnPropertyChanged(string propertyName)
        {
            // Copies the delegate first, so a handler removed on another thread between the null
            // check and the call cannot leave a null to invoke.
            var eh = _PropertyChanged;
            if (eh != null)
                eh(this, new PropertyChangedEventArgs(propertyName));
        }

        private void UserControl_MouseEnter(object sender, MouseEventArgs e)
        {
        }

        private void UserControl_MouseLeave(object sender, MouseEventArgs e)
        {
        }
    }
}
