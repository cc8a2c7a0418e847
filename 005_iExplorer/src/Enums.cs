// The program's own enums that the tree uses and no file declared, written from their callers.
namespace iExplorer
{
    /// <summary>
    /// What an item in the file system views is; set once by each item's constructor.
    /// </summary>
    public enum FSItemType
    {
        None, Root, Device, DevicePath, LocalRoot, LocalPath, AppAccess, BooksAccess, Book,
        BookmarksRoot, BookmarkPath, DeviceBackupRoot, DeviceBackupExplorer, DeviceBackupPath, LocalBackupRoot,
        ICloudAccount, AddressBookRoot, AddressBookPerson, SMSRoot, SafariRoot, CallHistoryRoot, CalendarRoot,
        CalendarEventItem, NotesRoot, VoicemailRoot, VoicemailItem, VoiceMemosRoot, VoiceMemoItem,
        MediaRoot, MediaPlaylist, MediaTrack, PhotosRoot, PhotoAlbum, PhotoCategory, Photo, Dummy
    }

    /// <summary>
    /// What a drop or paste of one item onto another does.
    /// </summary>
    public enum IETransferActionType { Nothing, Copy, Move, MakeAlias, CreateBookmark }

    /// <summary>
    /// Where an item's own picture (thumbnail, album art, app icon) stands. Its first state is named
    /// Unknown, Default, NotChecked or NotLoaded by the different callers (the thumbnail queue, the
    /// converters, DisplayImage): one value, so each of them queues a new item's thumbnail.
    /// </summary>
    public enum IESpecialIconStatus { Unknown, Default = Unknown, NotChecked = Unknown, NotLoaded = Unknown, Loading, Loaded, NotAvailable, Error }

    /// <summary>
    /// An item is a file until it is made a folder (the leaf items' constructor sets neither).
    /// </summary>
    public enum IEFileSystemItemFolderOrFile { File, Folder }

    public enum IEFSIChildrenLoadingStatus { NotLoaded, Loading, Loaded, Error }

    public enum BackupLoadState { NotLoaded, Loading, Finished }

    /// <summary>
    /// Whether something (a chat's messages, a notes folder, an attachment's image) is loaded. Its
    /// readers name the state before loading NotLoaded, Waiting or Unloaded: one state, the default.
    /// </summary>
    public enum LoadingStatus { NotLoaded = 0, Waiting = 0, Unloaded = 0, Loading, Loaded, NotFound }

    /// <summary>
    /// Which view the center area shows for the selected item.
    /// </summary>
    public enum IECenterAreaViewMode
    {
        Welcome, Explorer, DeviceOverview, Backups, AddressBook, SMS, Safari, CallHistory, Calendar, Notes,
        Voicemail, VoiceMemos, MediaLibrary
    }

    public enum IEControlViewType { Explorer, MediaLibrary }

    /// <summary>How the preview pane shows a file (see MPUtilities.PreviewTypeWithFileName).</summary>
    public enum IEPreviewType { None, Unknown, Audio, Video, Voicemail, Image, Default }

    public enum IEOverViewButtonType
    {
        // The overview's button manager lists the types from Music up to 18 (its tabs by category): Music comes
        // first, the 19 buttons it shows follow, BackupExplorer (no button there) last.
        Music, AutoTransfer, PhotosAndVideo, VoiceMemos, Messages, Voicemail, Contacts, CallHistory, Notes, Safari, Calendar,
        AwesomeFilesDocs, Documents, MediaFolder, Apps, Backups, MountDevice, Root, Bookmarks, BackupExplorer
    }

    /// <summary>
    /// Which part of an app the app access item opens.
    /// </summary>
    public enum AppAccessType { None, Documents, Root }

    /// <summary>
    /// What the backup overview shows over its content.
    /// </summary>
    public enum BackupOverlayMode { Content, Busy, CreateBackup, EncryptedBackup, DamagedBackup }

    /// <summary>
    /// What a copy does when the target file already exists.
    /// </summary>
    public enum FileExistsBehavior { abort, skip, replace, increment }

    /// <summary>
    /// What a copy does when the target folder already exists.
    /// </summary>
    public enum DirectoryExistsBehavior { abort, merge, increment }

    public enum IECallHistoryItemType { Unknown, Incoming, Outgoing, Missed, Canceled, IncomingFaceTime, OutgoingFaceTime }

    public enum SMSDatabaseType { Legacy, IOS6 }

    /// <summary>
    /// A tapback's kind is its message's associated_message_type (2000 to 2005).
    /// </summary>
    public enum TapbackKind { None = 0, Love = 2000, Like = 2001, Dislike = 2002, Laugh = 2003, Emphasize = 2004, Question = 2005 }

    /// <summary>
    /// A recording's label preset (ZLABELPRESET); Unknown and a missing preset read as "Recording".
    /// </summary>
    public enum MPVoiceMemoType { Unknown = -1, None = 0, Custom = 1, Note = 2 }

    public enum MPDatabaseType { iTunesDB, MediaLibrarySqlite, PurchasesFolder, RingtonesPlist, VoiceMemoDB }

    public enum MPMediaTrackType { Unknown, Music, Movie, MusicVideo, TvShow, Podcast, VideoPodcast, AudioBook, iTunesU, Ringtone, VoiceMemo }

    public enum MPMediaPlaylistType
    {
        None, Unknown, Normal, User, Smart, Genius, Purchased, Music, Video, MusicVideos, TV, Podcasts, Books, iTunesU,
        Ringtones, VoiceMemos
    }

    public enum MPMediaTrackStatus
    {
        OnDeviceOnly, OnDeviceAndPC, InICloud, CopyingFile, QueuedForiTunesImport, ImportingToiTunes, FailedTransfer,
        FailediTunesImport, FailedCount
    }

    public enum MPMediaTrackTransferErrorType { NoError, CopyFileError, MetadataError, iTunesImportError }

    public enum MPPhotoType { Photo, Video }

    public enum MPPhotoOrientation { Degrees_0, Degrees_90, Degrees_180, Degrees_270 }

    public enum MPPhotoAlbumType { Unknown, Normal, Regular, Generic, CameraRoll, PhotoStream, Event, Face, RecordedVideos, Wallpaper }
}

namespace Pelridex.VCard
{
    [System.Flags]
    enum HomeWorkTypes { None = 0, Home = 1, Work = 2 }

    [System.Flags]
    enum PhoneTypes { None = 0, Voice = 1, Fax = 2, Msg = 4, Cell = 8, Pager = 16, BBS = 32, Modem = 64, Car = 128, ISDN = 256, Video = 512 }

    [System.Flags]
    enum LabelTypes { None = 0, Domestic = 1, International = 2, Postal = 4, Parcel = 8 }
}

namespace iExplorer
{
    public enum ContactExportType { Csv, Vcard }

    public enum MessageExportType { txt, csv, pdf, attachments, images }

    public enum CallHistoryExportType { Csv, Txt }

    /// <summary>
    /// How a phone number is written (DEFAULT: as this computer's region writes it).
    /// </summary>
    public enum PhoneNumberFormatPreference { DEFAULT }

    public enum NoteExportType { Txt, Pdf }

    public enum SafariExportType { Csv, Txt, Html }
}

namespace iExplorer.Controls
{
    /// <summary>
    /// The icon of an item in the navigation bar (the older IENavbarIconType is the same enum).
    /// </summary>
    public enum NavbarIconType
    {
        Unknown, Root, Folder, Home, Desktop, Documents, InternalDisk, RemovableDisk, AirDrop,
        iPhone, iPad, iPod, iPodTouch, Apps, Media, Book, Bookmark, Add, Remove,
        Backup, BackupRoot, BackupExplorer, iCloud, AddressBook, SMS, Safari, CallHistory, Calendar, Notes, VoiceMail,
        VoiceMemo, Camera, Photo, PhotosRoot, PhotoStream, EventPhotoAlbum, FacePhotoAlbum, GenericPhotoAlbum, RecordedVideos,
        MediaLibrary, Music, Movie, TvShow, Podcast, Audiobook, iTunesU, Ringtone, Purchased, Playlist, SmartPlaylist
    }
}
