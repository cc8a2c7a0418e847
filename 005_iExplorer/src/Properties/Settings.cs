// The program's saved settings: every setting the program reads, with plain defaults
// (written from the callers; the settings designer's file was not in the tree).
namespace iExplorer.Properties
{
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        /// <summary>
        /// The one shared settings object, made when the class is first used. Synchronized wraps it
        /// so that each single read or write of a setting takes a lock, and threads calling it at
        /// once do not interleave inside one access.
        /// </summary>
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        /// <summary>
        /// Every caller reads and writes this one instance, so a value set in one place is seen
        /// everywhere at once. The values reach the user's configuration file only when Save is
        /// called on it; a restart before that brings back the last saved values or the defaults.
        /// </summary>
        public static Settings Default
        {
            // Only each get or set on its own is locked. A read followed by a write is two
            // separate steps, so two threads toggling the same flag can both act on the same old
            // value.
            get { return defaultInstance; }
        }

        /// <summary>
        /// User scope lets the value be changed while the program runs and keeps it for each
        /// Windows user. The default text "True" is converted to the property's type, bool, and is
        /// used until a saved value exists.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool CheckForUpdatesAtStartup
        {
            // The indexer key must equal the property name exactly, because the settings base
            // looks the value up by that name; a mismatch throws
            // SettingsPropertyNotFoundException. Renaming a property also leaves any value saved
            // under the old name unread, so the user silently falls back to the default.
            get { return ((bool)(this["CheckForUpdatesAtStartup"])); }
            // Assigning through the indexer first raises SettingChanging, whose handlers can
            // cancel the change, and then PropertyChanged, so views bound to the setting see the
            // new value.
            set { this["CheckForUpdatesAtStartup"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool callUpgrade
        {
            // The cast unboxes the stored object. It holds because both the default and any saved
            // value are converted to the declared bool type before they are kept.
            get { return ((bool)(this["callUpgrade"])); }
            set { this["callUpgrade"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool ShowLocalDriveInNavBar
        {
            get { return ((bool)(this["ShowLocalDriveInNavBar"])); }
            set { this["ShowLocalDriveInNavBar"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool DoNotRecopyDuplicates
        {
            get { return ((bool)(this["DoNotRecopyDuplicates"])); }
            set { this["DoNotRecopyDuplicates"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool CheckiTunesForExistingTracks
        {
            get { return ((bool)(this["CheckiTunesForExistingTracks"])); }
            set { this["CheckiTunesForExistingTracks"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool ImportTracksToiExplorerPlaylist
        {
            get { return ((bool)(this["ImportTracksToiExplorerPlaylist"])); }
            set { this["ImportTracksToiExplorerPlaylist"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool DoAutomounting
        {
            get { return ((bool)(this["DoAutomounting"])); }
            set { this["DoAutomounting"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool ShowOnlyAppsWithFileAccess
        {
            get { return ((bool)(this["ShowOnlyAppsWithFileAccess"])); }
            set { this["ShowOnlyAppsWithFileAccess"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool MessagesPDFIncludeHeader
        {
            get { return ((bool)(this["MessagesPDFIncludeHeader"])); }
            set { this["MessagesPDFIncludeHeader"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool DoNotDuplicateReferencesInPlaylists
        {
            get { return ((bool)(this["DoNotDuplicateReferencesInPlaylists"])); }
            set { this["DoNotDuplicateReferencesInPlaylists"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool MessagesPDFShowParticipantAddress
        {
            get { return ((bool)(this["MessagesPDFShowParticipantAddress"])); }
            set { this["MessagesPDFShowParticipantAddress"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool MessagesPDFShowAllParticipants
        {
            get { return ((bool)(this["MessagesPDFShowAllParticipants"])); }
            set { this["MessagesPDFShowAllParticipants"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool EnableDiskModeHijacking
        {
            get { return ((bool)(this["EnableDiskModeHijacking"])); }
            set { this["EnableDiskModeHijacking"] = value; }
        }

        /// <summary>
        /// The iTunes metadata flags from here through iTunesMetadataAlbumArtist all default to
        /// true, so a user with no saved settings has every one of them on. Each flag is stored and
        /// read under its own name, so turning one off leaves the rest as they are.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataYear
        {
            get { return ((bool)(this["iTunesMetadataYear"])); }
            set { this["iTunesMetadataYear"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataTrackNumber
        {
            get { return ((bool)(this["iTunesMetadataTrackNumber"])); }
            set { this["iTunesMetadataTrackNumber"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataTrackCount
        {
            get { return ((bool)(this["iTunesMetadataTrackCount"])); }
            set { this["iTunesMetadataTrackCount"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataTitle
        {
            get { return ((bool)(this["iTunesMetadataTitle"])); }
            set { this["iTunesMetadataTitle"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataStopTime
        {
            get { return ((bool)(this["iTunesMetadataStopTime"])); }
            set { this["iTunesMetadataStopTime"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataStartTime
        {
            get { return ((bool)(this["iTunesMetadataStartTime"])); }
            set { this["iTunesMetadataStartTime"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataRating
        {
            get { return ((bool)(this["iTunesMetadataRating"])); }
            set { this["iTunesMetadataRating"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataPlayCount
        {
            get { return ((bool)(this["iTunesMetadataPlayCount"])); }
            set { this["iTunesMetadataPlayCount"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataGenre
        {
            get { return ((bool)(this["iTunesMetadataGenre"])); }
            set { this["iTunesMetadataGenre"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataDiscNumber
        {
            get { return ((bool)(this["iTunesMetadataDiscNumber"])); }
            set { this["iTunesMetadataDiscNumber"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataDiscCount
        {
            get { return ((bool)(this["iTunesMetadataDiscCount"])); }
            set { this["iTunesMetadataDiscCount"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataComposer
        {
            get { return ((bool)(this["iTunesMetadataComposer"])); }
            set { this["iTunesMetadataComposer"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataComment
        {
            get { return ((bool)(this["iTunesMetadataComment"])); }
            set { this["iTunesMetadataComment"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataArtist
        {
            get { return ((bool)(this["iTunesMetadataArtist"])); }
            set { this["iTunesMetadataArtist"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataAlbum
        {
            get { return ((bool)(this["iTunesMetadataAlbum"])); }
            set { this["iTunesMetadataAlbum"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool iTunesMetadataAlbumArtist
        {
            get { return ((bool)(this["iTunesMetadataAlbumArtist"])); }
            set { this["iTunesMetadataAlbumArtist"] = value; }
        }

        /// <summary>
        /// From here through SixFlags the flags default to false, the reverse of those above. A new
        /// user starts with each of them off until it is set and saved.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool AllowInBackground
        {
            get { return ((bool)(this["AllowInBackground"])); }
            set { this["AllowInBackground"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool OnLoginStartupDontOpenWindow
        {
            get { return ((bool)(this["OnLoginStartupDontOpenWindow"])); }
            set { this["OnLoginStartupDontOpenWindow"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool AutoMountForAnyDevice
        {
            get { return ((bool)(this["AutoMountForAnyDevice"])); }
            set { this["AutoMountForAnyDevice"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool DidCopyKeyFromIE3
        {
            // A flag like this stays true once set and saved, because nothing in the settings
            // layer resets it; only a caller assigning false, or a reset of the settings, brings
            // back the default.
            get { return ((bool)(this["DidCopyKeyFromIE3"])); }
            set { this["DidCopyKeyFromIE3"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool AcceptedRootFolderWarning
        {
            get { return ((bool)(this["AcceptedRootFolderWarning"])); }
            set { this["AcceptedRootFolderWarning"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool AcceptedMediaFolderWarning
        {
            get { return ((bool)(this["AcceptedMediaFolderWarning"])); }
            set { this["AcceptedMediaFolderWarning"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool SixFlags
        {
            get { return ((bool)(this["SixFlags"])); }
            set { this["SixFlags"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string MediaTransferDirectory
        {
            // Whatever text was saved comes back unchecked. The settings layer does not test that
            // it names an existing folder, so callers must handle a missing or unusable path.
            get { return ((string)(this["MediaTransferDirectory"])); }
            set { this["MediaTransferDirectory"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string iTunesMusicLibraryXMLPath
        {
            get { return ((string)(this["iTunesMusicLibraryXMLPath"])); }
            set { this["iTunesMusicLibraryXMLPath"] = value; }
        }

        /// <summary>
        /// This is held as free text, not as an enumeration: any string that is saved is returned
        /// as it is. Callers that compare it against their known values must therefore cope with a
        /// value matching none of them.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("medium")]
        public string SplitPDFMessages
        {
            get { return ((string)(this["SplitPDFMessages"])); }
            set { this["SplitPDFMessages"] = value; }
        }

        /// <summary>
        /// In C# source each "\\" is one backslash, so the stored default is the text \$a\$b\$n $t.
        /// The settings layer only keeps this text; it does not read the $ codes in it.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("\\$a\\$b\\$n $t")]
        public string MediaTransferFilePathFormat
        {
            get { return ((string)(this["MediaTransferFilePathFormat"])); }
            set { this["MediaTransferFilePathFormat"] = value; }
        }

        /// <summary>
        /// The default "0" is converted to the ulong 0.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public ulong DiskMountFreeModeByteCount
        {
            // The cast unboxes, which succeeds only for a boxed ulong. A value assigned through
            // this property is always one, but an int or long put in through the indexer would
            // make this getter throw InvalidCastException.
            get { return ((ulong)(this["DiskMountFreeModeByteCount"])); }
            set { this["DiskMountFreeModeByteCount"] = value; }
        }

        /// <summary>
        /// With no DefaultSettingValue, this collection setting reads as null until a collection is
        /// assigned. Callers must therefore make one, assign it and then add to it, rather than
        /// adding to the value the getter returns.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Collections.Specialized.StringCollection AutoMountItems
        {
            // StringCollection keeps its strings in the order they were added and allows the same
            // string twice, so any check against duplicates has to happen before Add.
            get { return ((global::System.Collections.Specialized.StringCollection)(this["AutoMountItems"])); }
            // Assigning a collection, even the same instance again, goes through the indexer and
            // raises the change events. Adding to a collection already held raises none.
            set { this["AutoMountItems"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Collections.Specialized.StringCollection DeviceBookmarks
        {
            // Like AutoMountItems, this is null for a user who has never saved one, and it is
            // stored as a list of strings under its own name.
            get { return ((global::System.Collections.Specialized.StringCollection)(this["DeviceBookmarks"])); }
            set { this["DeviceBookmarks"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Collections.Specialized.StringCollection LocalBookmarks
        {
            // This is kept apart from DeviceBookmarks, so the two lists are read, changed and
            // saved independently of each other.
            get { return ((global::System.Collections.Specialized.StringCollection)(this["LocalBookmarks"])); }
            set { this["LocalBookmarks"] = value; }
        }
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Collections.Specialized.StringCollection DeviceBackupSearchPaths
        {
            // This reads as null as well until a collection is assigned. Its order is kept as
            // stored, so callers walking it meet the paths in the order they were added.
            get { return ((global::System.Collections.Specialized.StringCollection)(this["DeviceBackupSearchPaths"])); }
            set { this["DeviceBackupSearchPaths"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string CreateNewBackupRootDirectory
        {
            // This is stored apart from MediaTransferDirectory, so setting one leaves the other as
            // it was.
            get { return ((string)(this["CreateNewBackupRootDirectory"])); }
            set { this["CreateNewBackupRootDirectory"] = value; }
        }
    }
}
