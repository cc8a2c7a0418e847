/*
 * Represents one device backup folder on disk and publishes its state to bound views through
 * change notifications. The constructor checks the folder, and for an existing one Initialize
 * loads metadata, which sets password status, date and size. Initialize then retries any saved
 * password, picks the Manifest.db or mbdb reader and prepares a task that reads the domain roots.
 * A static registry keyed by folder path collects backups found in search paths and raises
 * AddedBackups for new ones. A backup run launches the device backup tool in the background and
 * then calls Initialize again synchronously, so the refreshed folder is read before the run
 * reports success.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows;
using Humanizer;
using Humanizer.Bytes;
using iExplorer.Backup_Management;
using iExplorer.Backup_Management.Encryption;
using iExplorer.Lib;
using iExplorer.PlistCS;
using iExplorer.Tasks;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// This class serves as the holder of an mb / mbdb pair on iOS devices.
    /// </summary>
    public class MPDeviceBackup : INotifyPropertyChanged
    {
        #region Serial: Init
        /// <summary>
        /// Folder existence, location and device ID are recorded first, so a backup whose folder is
        /// missing still has an identity and can drive the create-backup overlay; only an existing
        /// folder goes on to Initialize.
        /// </summary>
        public MPDeviceBackup(string deviceID, string location, bool loadDomainRoots = true, bool async = true)
        {
            BackupExists = Directory.Exists(location);
            Location = location;
            DeviceID = deviceID;

            if (!BackupExists) return;

            Initialize(loadDomainRoots, async);
        }

        /// <summary>
        /// Also runs again after a backup run: it re-checks the folder and replaces Metadata, whose
        /// setter refreshes password status, date, size and dependent properties. With async true
        /// the domain-roots task is only built here, not started; with async false password
        /// checking and domain loading finish before this returns.
        /// </summary>
        void Initialize(bool loadDomainRoots = true, bool async = true)
        {
            BackupExists = Directory.Exists(Location);
            Metadata = BackupExists ? new BackupMetadata(Location) : null;

            if (!BackupExists) return;

            // The task body reads whichever reader exists when it runs, so the reader assignment
            // further down must happen before the task starts. Manifest.db backups list their
            // domains directly; for mbdb backups, nodes with an empty relative path are the domain
            // roots.
            LoadDomainRoots = new IETask(() =>
            {
                DomainRoots = manifestDBReader != null
                    ? manifestDBReader.ReadDomainNodes()
                    : mbdbReader.BackupNodes?.Where(x => string.IsNullOrEmpty(x.relativePath))
                        .ToList();
            }, "loading backup");

            if (IsEncrypted && SavedPasswordWithKey != null)
            {
                // A password saved for this folder is retried on the thread pool; on success
                // VerifyPassword sets Decryptor, which clears RequiresPassword without the user
                // typing anything.
                var passwordVerifyTask = Task.Factory.StartNew(() => VerifyPassword(SavedPasswordWithKey));
                if (!async)
                {
                    passwordVerifyTask.Wait();
                }
            }

            // Readers are created only when Status.plist reports a non-empty backup state and the
            // caller wants domains; a valid Manifest.db is preferred over the mbdb files.
            if (!BackupIsEmpty && loadDomainRoots)
            {
                //If this is an iOS device running iOS 10 or later the following will prepare to read the new "Manifest.db" catalog, iOS 9 and earlier devices will still use the older iOS 4 "mbdb" and "mddt" files
                if (ManifestDBReader.ValidManifestInDirectory(Location))
                    manifestDBReader = new ManifestDBReader(this);
                else
                    mbdbReader = new MBDBReader(this);

                // Synchronous mode starts the domain task and blocks until DomainRoots is set, so
                // _PerformBackup hands back a backup whose domains are already read.
                if (!async)
                {
                    LoadDomainRoots?.Start();
                    LoadDomainRoots?.Task.Wait();
                }
            }
        }

        #endregion

        /// <summary>
        /// Each backup has its own cache, so the constant key used by StatusPlist cannot collide
        /// between backups.
        /// </summary>
        private ObjectCacheAdapter _Cache = new ObjectCacheAdapter();
        private ObjectCacheAdapter Cache
        {
            get { return _Cache; }
            set
            {
                if (Equals(_Cache, value)) return;
                _Cache = value;
                OnPropertyChanged(nameof(Cache));
            }
        }

        private static bool _hasLoadedDefaultBackups = false;

        /// <summary>
        /// Keyed by backup folder path; this class only adds entries, so one object stands for each
        /// registered folder.
        /// </summary>
        public static ConcurrentDictionary<string, MPDeviceBackup> AvailableBackups { get; set; } =
            new ConcurrentDictionary<string, MPDeviceBackup>();

        public static void LoadBackupsInBackupSearchPaths()
        {
            // The flag is set before scanning, so later calls return at once; folders that appear
            // afterwards are found only through LoadBackupsInDirectory or GetBackupWithPath.
            if (_hasLoadedDefaultBackups) return;

            _hasLoadedDefaultBackups = true;

            DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths.ForEach(x => LoadBackupsInDirectory(x));
        }

        public static void LoadBackupsInDirectory(string dir)
        {
            if (!Directory.Exists(dir)) return;

            List<MPDeviceBackup> addedBackups = new List<MPDeviceBackup>();

            // Keeps subfolders whose path yields a device ID and that are not already some
            // registered backup's Location; each one becomes a new backup that initializes itself
            // with asynchronous loading.
            var availableDirectories = Directory.GetDirectories(dir).Select(x => System.IO.Path.Combine(dir, x))
                .Where(x => DeviceBackupUtils.DeviceIDFromFullPath(x) != null)
                .Where(x => AvailableBackups.Values.Any(y => y.Location == x) == false);

            availableDirectories
                .Select(x => new MPDeviceBackup(DeviceBackupUtils.DeviceIDFromFullPath(x), x)).ForEach(x =>
                {
                    // TryAdd on the folder path keeps a folder added concurrently, for example
                    // through GetBackupWithPath, from being replaced, and only backups actually
                    // inserted are reported.
                    if (AvailableBackups.TryAdd(x.Location, x))
                        addedBackups.Add(x);
                });

            // AddedBackups fires once per call with the whole batch through Invoker, and not at
            // all when nothing new was found.
            if (addedBackups.Any())
                Invoker.Start(() => { AddedBackups?.Invoke(addedBackups); });
        }

        #region Public Properties

        public delegate void AddedBackupsEventHandler(List<MPDeviceBackup> backups);

        public static event AddedBackupsEventHandler AddedBackups;

        public string DeviceID { get; }
        public string Location { get; }

        /// <summary>The backup's folder (the backup views' name for Location).</summary>
        public string FullPath => Location;

        private bool _BackupExists;

        public bool BackupExists
        {
            get { return _BackupExists; }
            // Existence feeds readiness, the overlay and the overview title, so those are
            // re-announced along with it.
            set
            {
                if (_BackupExists == value) return;
                _BackupExists = value;
                OnPropertyChanged(nameof(BackupIsReady));
                OnPropertyChanged(nameof(OverlayMode));
                OnPropertyChanged(nameof(BackupOverviewTitle));
                OnPropertyChanged(nameof(BackupExists));
            }
        }

        private BackupDecryptor _Decryptor;

        public BackupDecryptor Decryptor
        {
            get { return _Decryptor; }
            // A non-null Decryptor is what clears RequiresPassword; VerifyPassword assigns one
            // only after the keybag unlocks.
            set
            {
                if (Equals(_Decryptor, value)) return;
                _Decryptor = value;
                OnPropertyChanged(nameof(RequiresPassword));
                OnPropertyChanged(nameof(BackupIsReady));
                OnPropertyChanged(nameof(OverlayMode));
                OnPropertyChanged(nameof(Decryptor));
            }
        }

        /// <summary>
        /// Example: an encrypted backup whose password has not been verified gives true; after
        /// VerifyPassword succeeds it gives false.
        /// </summary>
        public bool RequiresPassword => IsEncrypted && Decryptor == null;

        public bool IsVerifyingPassword => PassStatus == PasswordStatus.VerifyingPassword;


        public bool PasswordVerificationFailed => PassStatus == PasswordStatus.PasswordVerificationFailed;

        private PasswordStatus _PassStatus = PasswordStatus.Unknown;

        public PasswordStatus PassStatus
        {
            get { return _PassStatus; }
            set
            {
                if (_PassStatus == value) return;
                _PassStatus = value;
                OnPropertyChanged(nameof(IsVerifyingPassword));
                OnPropertyChanged(nameof(PasswordVerificationFailed));
                OnPropertyChanged(nameof(PassStatus));
            }
        }

        private BackupMetadata _Metadata;

        public BackupMetadata Metadata
        {
            get { return _Metadata; }
            // Replacing the metadata runs OnMetadataChanged before Metadata itself is announced,
            // so listeners already see the updated password status, date and size.
            private set
            {
                if (Equals(_Metadata, value)) return;
                _Metadata = value;
                OnPropertyChanged(nameof(BackupIsReady));
                OnPropertyChanged(nameof(OverlayMode));
                OnPropertyChanged(nameof(IsEncrypted));
                OnPropertyChanged(nameof(RequiresPassword));
                OnPropertyChanged(nameof(IsEncrypted_IOS3));
                OnPropertyChanged(nameof(BackupError));
                OnPropertyChanged(nameof(DeviceName));
                OnPropertyChanged(nameof(ShortDisplayName));
                OnPropertyChanged(nameof(BackupOverviewTitle));
                OnPropertyChanged(nameof(PhoneNumber));
                OnPropertyChanged(nameof(IsPhoneType));
                OnPropertyChanged(nameof(ProductName));
                OnPropertyChanged(nameof(IOSVersion));
                OnMetadataChanged();
                OnPropertyChanged(nameof(Metadata));
            }
        }

        void OnMetadataChanged()
        {
            // Without metadata nothing is set, so a missing folder keeps Unknown status, no date
            // and no size.
            if (Metadata == null) return;

            // This only reflects encryption; the saved-password check Initialize starts afterwards
            // moves an encrypted backup on to VerifyingPassword and then a result.
            if (Metadata?.IsEncrypted == false)
                PassStatus = PasswordStatus.BackupNotEncrypted;

            if (Metadata?.IsEncrypted ?? false)
                PassStatus = PasswordStatus.NeedsPassword;

            var dirInfo = new DirectoryInfo(Location);
            // The Status.plist date wins over the metadata date; only when both are missing does
            // the newest write time of a top-level file stand in.
            Date = StatusDate ?? Metadata?.Date;

            //Set the long backup date
            if (dirInfo.GetFiles().Any())
            {
                Date = Date ?? dirInfo.EnumerateFiles("*", SearchOption.TopDirectoryOnly).Max(x => x.LastWriteTimeUtc);
                // Size sums every file in the folder tree; files of 10 and 20 bytes give 30 bytes.
                // With no files at the top level, size stays null even if subfolders hold files.
                BackupSize = dirInfo.EnumerateFiles("*", SearchOption.AllDirectories).Aggregate(0L,
                    (a, c) => a + c.Length).Bytes();
            }
            else BackupSize = null;
        }

        public bool BackupIsReady
        {
            // Ready means the folder exists, Manifest.plist was loaded and no password is
            // outstanding; for an unencrypted backup only the first two matter.
            get
            {
                if (!BackupExists)
                    return false;

                if (Metadata?.ManifestPlist != null)
                    return !RequiresPassword;

                return false;
            }
        }

        public event BackupUpdateCompletedHandler BackupUpdateCompleted;

        void OnBackupUpdateCompleted(string directory)
        {
            BackupUpdateCompleted?.Invoke(directory);
        }

        public delegate void BackupUpdateCompletedHandler(string directory);

        public IETask StartNewPerformBackupTask(string rootPath = null)
        {
            // The flag is raised synchronously so bound views show progress before the tool
            // starts; the task is also kept in PerformBackupTask, which OverlayMode and
            // BackupError read.
            IsPerformingBackup = true;

            #region Background Task
            var task = new Task<string>(() => _PerformBackup(rootPath));
            var ietask = new IETask(task, "backing up device");

            task.ContinueWith(x =>
            {
                // The backup has ended, however it ended (nothing else clears the flag).
                IsPerformingBackup = false;
                // Faulted or cancelled runs skip the message and the event; a fault stays visible
                // through PerformBackupTask in BackupError and OverlayMode.
                if (x.Status != TaskStatus.RanToCompletion) return;

                Snack.QueueMessage("Backup update completed");

                // The event carries the root path used, which is null when neither a path nor a
                // default root directory was available.
                OnBackupUpdateCompleted(x.Result);
            });

            ietask.Start();

            #endregion

            PerformBackupTask = ietask;

            return ietask;
        }

        private IETask _PerformBackupTask;

        public IETask PerformBackupTask
        {
            get { return _PerformBackupTask; }
            set
            {
                if (Equals(_PerformBackupTask, value)) return;
                _PerformBackupTask = value;
                OnPropertyChanged(nameof(OverlayMode));
                OnPropertyChanged(nameof(BackupError));
                OnPropertyChanged(nameof(PerformBackupTask));
            }
        }

        private bool _IsPerformingBackup;

        public bool IsPerformingBackup
        {
            get { return _IsPerformingBackup; }
            set
            {
                if (_IsPerformingBackup == value) return;
                _IsPerformingBackup = value;
                OnPropertyChanged(nameof(PerformingBackupOrSnapshotIsUploading));
                OnPropertyChanged(nameof(OldBackupMessageIsVisible));
                OnPropertyChanged(nameof(IsPerformingBackup));
            }
        }

        /// <summary>
        /// The snapshot parts are read from the cached Status.plist and raise no notification of
        /// their own; this value is re-announced only when IsPerformingBackup changes.
        /// </summary>
        public bool PerformingBackupOrSnapshotIsUploading
            => IsPerformingBackup || SnapshotStateIsUploading || SnapshotStateIsMoving;

        private IETask _LoadDomainRoots;

        public IETask LoadDomainRoots
        {
            get { return _LoadDomainRoots; }
            set
            {
                if (Equals(_LoadDomainRoots, value)) return;
                _LoadDomainRoots = value;
                OnPropertyChanged(nameof(LoadDomainRoots));
            }
        }

        public BackupOverlayMode OverlayMode
        {
            // Checks run in priority order. A ready backup shows content; a missing folder shows
            // busy while a backup task is active, otherwise create-backup. Then come password
            // entry and damage from a failed backup run, and busy covers anything else, such as a
            // folder without a loaded Manifest.plist.
            get
            {
                if (BackupIsReady)
                    return BackupOverlayMode.Content;

                if (!BackupExists)
                {
                    return (PerformBackupTask?.IsActive ?? false)
                        ? BackupOverlayMode.Busy
                        : BackupOverlayMode.CreateBackup;
                }

                if (RequiresPassword)
                    return BackupOverlayMode.EncryptedBackup;

                if (PerformBackupTask?.Task.IsFaulted ?? false)
                    return BackupOverlayMode.DamagedBackup;

                return BackupOverlayMode.Busy;
            }
        }

        public bool IsEncrypted => Metadata?.IsEncrypted ?? false;

        public bool IsEncrypted_IOS3
        {
            // Only an encrypted backup can be an iOS 3 one: its metadata has no BackupKeybag for
            // the keybag-based decryptor to unlock.
            get
            {
                if (IsEncrypted)
                {
                    //While iOS4,5 etc e.g. iOS 5 (and 4.3 and above) provide encryption they do it through a different system, thus we can return false
                    return Metadata?.BackupKeybag == null;
                }

                return false;
            }
        }

        public string BackupError
        {
            // Only the first matching reason is returned, in this order, and null means there is
            // nothing to show. A backup whose Status.plist is missing or has no state counts as
            // empty and gets the damaged message.
            get
            {
                if (IsEncrypted_IOS3)
                    return
                        "This backup is encrypted.  iExplorer can only read encrypted backups for iOS 4 and later.";

                if (PerformBackupTask?.Task.IsFaulted ?? false)
                    return PerformBackupTask?.Task.Exception?.Message;

                if (BackupIsEmpty)
                    return "iExplorer found backup data for this device, but it appears to be damaged.";

                return null;
            }
        }

        public string DeviceName => Metadata?.DeviceName;
        public string PhoneNumber => Metadata?.PhoneNumber;
        public string ProductName => Metadata?.ProductName;

        private DateTime? _Date;

        public DateTime? Date
        {
            get { return _Date; }
            private set
            {
                if (_Date == value) return;
                _Date = value;
                OnPropertyChanged(nameof(BackupOverviewTitle));
                OnPropertyChanged(nameof(BackupAge));
                OnPropertyChanged(nameof(OldBackupMessage));
                OnPropertyChanged(nameof(OldBackupMessageIsVisible));
                OnPropertyChanged(nameof(Date));
            }
        }

        /// <summary>
        /// Falls back from device name to phone number, then to product name plus device ID, then
        /// to the bare device ID; with only ProductName "iPad" known, the result is "iPad "
        /// followed by the ID.
        /// </summary>
        public string ShortDisplayName => DeviceName ?? PhoneNumber ?? ((ProductName != null) ? (ProductName + " " + DeviceID) : DeviceID);

        public string BackupOverviewTitle
        {
            get
            {
                if (!BackupExists) return "Device Backup Overview [not available]";
                // The pieces are joined with " / ", giving for example "iOS Device / Backup / 2
                // days ago" when no device name is known.
                return new List<string> { (DeviceName ?? "iOS Device"), "Backup", Date?.Humanize(false) }.Compact().Join(" / ");
            }
        }
        public Version IOSVersion => Metadata?.ProductVersion;

        private ByteSize? _BackupSize;

        public ByteSize? BackupSize
        {
            get { return _BackupSize; }
            private set
            {
                if (_BackupSize == value) return;
                _BackupSize = value;
                OnPropertyChanged(nameof(BackupSizeHumanized));
                OnPropertyChanged(nameof(BackupSize));
            }
        }

        /// <summary>
        /// The "#.#" format shows at most one decimal place.
        /// </summary>
        public string BackupSizeHumanized => BackupSize?.Humanize("#.#");

        public bool IsPhoneType
        {
            // A phone number alone gives true; otherwise the product name is checked
            // case-insensitively for "phone", so "iPhone" matches and "iPad" does not, and missing
            // data gives false.
            get
            {
                if (string.IsNullOrWhiteSpace(PhoneNumber))
                    return ProductName?.ToLower().Contains("phone") ?? false;
                return true;
            }
        }


        private ManifestDBReader _manifestDBReader;

        /// <summary>
        /// Set only by Initialize, for Manifest.db backups; while it is null, FindNode and the
        /// domain task fall back to mbdbReader.
        /// </summary>
        public ManifestDBReader manifestDBReader
        {
            get { return _manifestDBReader; }
            private set
            {
                if (Equals(_manifestDBReader, value)) return;
                _manifestDBReader = value;

                OnPropertyChanged(nameof(manifestDBReader));
            }
        }


        private MBDBReader _mbdbReader;

        public MBDBReader mbdbReader
        {
            get { return _mbdbReader; }
            private set
            {
                if (Equals(_mbdbReader, value)) return;
                _mbdbReader = value;

                OnPropertyChanged(nameof(mbdbReader));
            }
        }

        /// <summary>
        /// Serializes Status.plist reads for this backup, since StatusPlist is read from several
        /// background paths.
        /// </summary>
        private object statusPlistLock = new object();

        private List<MPDeviceBackupNode> _DomainRoots;

        public List<MPDeviceBackupNode> DomainRoots
        {
            get { return _DomainRoots; }
            set
            {
                if (Equals(_DomainRoots, value)) return;
                _DomainRoots = value;
                OnPropertyChanged(nameof(DomainRoots));
            }
        }

        public MPDeviceBackupNode FindNode(string domain, string path)
        {
            // Stripping the leading separator lets "/Library/Prefs" and "Library/Prefs" find the
            // same node. mbdb backups search the loaded node list linearly, while Manifest.db
            // backups query the database reader on each call.
            path = path.RemoveLeadingPathSeparator();

            return manifestDBReader == null ? mbdbReader.BackupNodes?.Find(x => x.DomainName == domain && x.relativePath == path) : manifestDBReader.ReadFileNode(domain, path);
        }


        #endregion Public Properties

        #region Encryption

        public bool VerifyPassword(string password)
        {
            // The password text is encoded as UTF-8 bytes before it is tried against the keybag.
            return VerifyPassword(new BackupDecryptor.PasswordWithKey { Password = Encoding.UTF8.GetBytes(password) });
        }

        public bool VerifyPassword(BackupDecryptor.PasswordWithKey passPair)
        {
            // Blocks until the check finishes, then reads the flag the closure set. PassStatus
            // passes through VerifyingPassword to a final value either way, and only a Noerr
            // unlock stores the password for the folder and installs the decryptor.
            bool rtn = false;

            IETask.StartNewAndWait("verifying backup decryption", () =>
            {
                PassStatus = PasswordStatus.VerifyingPassword;
                var newDecryptor = new BackupDecryptor();

                if (
                    newDecryptor.LoadManifestKeybagData(Metadata.BackupKeybag, passPair) == BackupDecryptor.Status.Noerr)
                {
                    SavedPasswordWithKey = passPair;
                    Decryptor = newDecryptor;
                    rtn = true;
                }

                PassStatus = rtn ? PasswordStatus.HasValidPassword : PasswordStatus.PasswordVerificationFailed;
            });

            return rtn;
        }

        public BackupDecryptor.PasswordWithKey SavedPasswordWithKey
        {
            get
            {
                // Read from IEBackupFSI under the folder's name on each access, so the value
                // outlives this object; the setter skips writes that equal the stored value.
                return IEBackupFSI.GetSavedPasswordWithKey(System.IO.Path.GetFileName(Location));
            }

            set
            {
                if (Equals(SavedPasswordWithKey, value)) return;

                IEBackupFSI.SetSavedPasswordWithKey(value, System.IO.Path.GetFileName(Location));
                OnPropertyChanged(nameof(SavedPasswordWithKey));
            }
        }

        /// <summary>
        /// Metadata sets BackupNotEncrypted or NeedsPassword; VerifyPassword moves to
        /// VerifyingPassword and then to HasValidPassword or PasswordVerificationFailed.
        /// </summary>
        public enum PasswordStatus
        {
            Unknown,
            BackupNotEncrypted,
            NeedsPassword,
            VerifyingPassword,
            HasValidPassword,
            PasswordVerificationFailed
        }

        #endregion Encryption

        #region INotifyPropertyChanged implementation

        public event PropertyChangedEventHandler PropertyChanged;

        public void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        #endregion

        #region Execute Commands
        string _PerformBackup(string rootPath)
        {
            // A null root leaves the location to the tool's default; a given root must exist,
            // otherwise DirectoryNotFoundException faults the backup task.
            rootPath = rootPath ?? DeviceBackupUtils.SharedInstance.CreateNewBackupRootDirectory;

            if (rootPath != null)
                if (!Directory.Exists(rootPath))
                    throw new DirectoryNotFoundException();

            // The root option is passed only when a root is known, with any quote characters
            // inside it backslash-escaped.
            string rootPathStr = rootPath != null ? "--root \"" + rootPath.Replace("\"", "\\\"") + "\" " : "";

            var startInfo = new ProcessStartInfo
            {
                FileName = DeviceBackupUtils.AppleMobileBackupExePath,
                Arguments = "--backup --target " + QuoteArgument(DeviceID) + " --source " + QuoteArgument(DeviceID) + " " + rootPathStr,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true
            };

            var proc = Process.Start(startInfo);
            // Both pipes are read while the tool runs: a full pipe would block it, and the wait with it.
            proc.BeginOutputReadLine();
            // Standard error is collected in full before waiting for exit, because it is scanned
            // for an error line afterwards.
            var stdErr = proc.StandardError.ReadToEnd();
            proc.WaitForExit();

            // The exit code is not consulted: the first "ERROR:" in standard error fails the run,
            // and the text after it, up to the line end, becomes the message.
            var error = new Regex("ERROR:(.*?)$", RegexOptions.Multiline).Match(stdErr);
            if (error.Success)
                throw new Exception($"An error occurred while backing up: {error.Groups[1].Value}.");

            // Free space is measured again because the backup has just written to disk.
            LowDiskSpaceMonitor.SharedInstance.UpdateAvailableDiskSpace();
            // The backup is read again from its folder (a new one had no metadata or readers).
            Initialize(true, false);

            return rootPath;
        }

        static string QuoteArgument(string value)
        {
            // Backslashes directly before a quote are doubled and the quote is escaped, so a\"b
            // becomes a\\\"b.
            var escaped = Regex.Replace(value ?? "", @"(\\*)""", @"$1$1\""");
            // Trailing backslashes are doubled because the closing quote follows them, so C:\dir\
            // becomes C:\dir\\ before quoting; a null value becomes an empty quoted argument.
            escaped = Regex.Replace(escaped, @"(\\+)$", @"$1$1");
            return "\"" + escaped + "\"";
        }

        #endregion
        #region Plist data

        public Dictionary<string, object> StatusPlist
        {
            get
            {
                const string cacheId = "iExplorer." + nameof(MPDeviceBackup) + "." + nameof(StatusPlist);
                // Results, including null from a missing or unreadable file, are stored with a
                // Duration option of 1000, so repeated getter calls in that window reuse one read.
                if (Cache.Contains(cacheId))
                    return Cache.Retrieve<Dictionary<string, object>>(cacheId);

                Dictionary<string, object> rtn;
                try
                {
                    // Any failure while reading or parsing gives null rather than an exception, so
                    // every dependent getter sees the plist as absent.
                    lock (statusPlistLock)
                    {
                        var plistPath = Path.Combine(Location, "Status.plist");
                        rtn = File.Exists(plistPath) ? Plist.readPlist(plistPath) as Dictionary<string, object> : null;
                    }
                }
                catch { rtn = null; }
                Cache.Store(cacheId, rtn, new Dictionary<string, object> { { "Duration", 1000 } });

                return rtn;
            }
        }

        public string BackupState
        {
            get
            {
                // Null when Status.plist is missing, lacks the key or holds a value that is not a
                // string.
                return StatusPlist?.ValueOrDefault("BackupState") as string;
            }
        }

        public string SnapshotState
        {
            get
            {
                return StatusPlist?.ValueOrDefault("SnapshotState") as string;
            }
        }

        /// <summary>
        /// These are exact, case-sensitive comparisons against the snapshot state text.
        /// </summary>
        public bool SnapshotStateIsUploading => SnapshotState == "uploading";
        public bool SnapshotStateIsMoving => SnapshotState == "moving";

        public string IsFullBackup
        {
            get
            {
                // The value is taken only as a string; a value of any other plist type gives null.
                return StatusPlist?.ValueOrDefault("IsFullBackup") as string;
            }
        }

        public DateTime? StatusDate
        {
            get
            {
                // The Date entry is cast from object, so a missing key gives null and a stored
                // date is converted to local time.
                var statusDate = (DateTime?)StatusPlist?.ValueOrDefault("Date");
                return statusDate == null ? (DateTime?)null : ((DateTime)statusDate).ToLocalTime();
            }
        }

        /// <summary>
        /// A missing Status.plist or BackupState counts as empty, which stops Initialize from
        /// creating readers and makes BackupError report damage.
        /// </summary>
        private bool BackupIsEmpty => string.IsNullOrEmpty(BackupState) || BackupState == "empty";

        public TimeSpan? BackupAge
        {
            get
            {
                // Age is measured against the clock on each read, so it grows without any change
                // notification; a Date 90 minutes ago gives TotalHours 1.5.
                if (!Date.HasValue) return null;

                DateTime now = DateTime.Now;
                return now.Subtract(Date.Value);
            }
        }

        public string OldBackupMessage => "This backup is " + BackupAge?.Humanize(1) + " old. Would you like to refresh it?";
        public bool OldBackupMessageIsVisible
        {
            get
            {
                // Shown only when not dismissed, at least one hour old, no backup running and the
                // device connected through a root FSI with a matching UUID; a null age fails the
                // hour test.
                if (HideOldBackupMessage == false)
                    if (BackupAge?.TotalHours >= 1)
                        if (IsPerformingBackup == false)
                            return IERootFSI.DeviceRootFSIs.Any(x => x.Device?.deviceUUID == DeviceID);

                return false;
            }
        }


        private bool _HideOldBackupMessage;

        public bool HideOldBackupMessage
        {
            get { return _HideOldBackupMessage; }
            set
            {
                // Dismissing the message re-announces its visibility, so bound views hide it at
                // once.
                if (_HideOldBackupMessage == value) return;
                _HideOldBackupMessage = value;
                OnPropertyChanged(nameof(OldBackupMessageIsVisible));
                OnPropertyChanged(nameof(HideOldBackupMessage));
            }
        }

        #endregion

        #region From the older copy (MPDeviceBackup.2.cs), written on this class

        public enum DeviceBackupState
        {
            /// <summary>
            /// The device has no backup ever or it has moved all backups to iCloud
            /// </summary>
            NoneOrICloud,
            /// <summary>
            /// Looks like the device was backed up, but not any state to be able to recover from.
            /// </summary>
            Damaged,
            /// <summary>
            /// Device encrypted iOS 3 backup, not supported
            /// </summary>
            Encrypted_iOS3,
            ExistsNotEncrypted,
            ExistsEncrypted,
            ConfirmedNone,
            ConfirmedICloud,
            ConfirmedDamaged,
        }

        /// <summary>
        /// The newest backup found for a device in the search paths, else the device's backup (not
        /// made yet) in the folder new backups are created in, which offers backup creation.
        /// </summary>
        public static MPDeviceBackup GetBackup(string deviceID)
        {
            // Search paths are scanned first, once per process. Among registered backups for the
            // device, the latest Status.plist date wins, and backups with no date sort first. With
            // none registered, a new unregistered object points at the device's folder under the
            // new-backup root or the default directory, and if that folder is missing it offers
            // backup creation.
            LoadBackupsInBackupSearchPaths();
            return AvailableBackups.Values.Where(x => x.DeviceID == deviceID).OrderBy(x => x.StatusDate).LastOrDefault()
                ?? new MPDeviceBackup(deviceID, Path.Combine(DeviceBackupUtils.SharedInstance.CreateNewBackupRootDirectory ?? DeviceBackupUtils.DefaultBackupDirectory, deviceID));
        }

        /// <summary>
        /// The backup in a folder, one per folder for the life of the process; null for a folder
        /// whose name is no device ID.
        /// </summary>
        public static MPDeviceBackup GetBackupWithPath(string fullPath)
        {
            string deviceID = DeviceIDFromFullPath(fullPath);
            if (deviceID == null) return null;
            // GetOrAdd keys on the exact path string, so one folder spelled two ways gets two
            // entries; under contention the factory can run more than once, but only one object is
            // stored.
            return AvailableBackups.GetOrAdd(fullPath, x => new MPDeviceBackup(deviceID, x));
        }

        public static string DeviceIDFromFullPath(string fullPath) => DeviceBackupUtils.DeviceIDFromFullPath(fullPath);

        /// <summary>
        /// True once the backup's domains are read.
        /// </summary>
        public bool IsParsed => DomainRoots != null;

        /// <summary>
        /// Whether the backup's folder holds a backup that can be read. An encrypted backup with no
        /// keybag in its manifest is the older iOS 3 format.
        /// </summary>
        public DeviceBackupState DoesiTunesBackupExist()
        {
            if (Location == null || !Directory.Exists(Location))
            {
                return DeviceBackupState.NoneOrICloud;
            }
            // The presence of Manifest.plist alone separates an existing backup from a damaged
            // one, and encryption is judged from the loaded metadata.
            if (File.Exists(System.IO.Path.Combine(Location, "Manifest.plist")))
            {
                if (IsEncrypted)
                {
                    return IsEncrypted_IOS3 ? DeviceBackupState.Encrypted_iOS3 : DeviceBackupState.ExistsEncrypted;
                }
                return DeviceBackupState.ExistsNotEncrypted;
            }
            return DeviceBackupState.Damaged;
        }

        /// <summary>
        /// Backs the device up into basePath; the explorer lists the backup again when it is done.
        /// </summary>
        public void BackupAndParseAsync(string basePath, IEBackupExplorerFSI explorer)
        {
            // A request made while a backup is running is ignored, not queued.
            if (IsPerformingBackup)
                return;
            StartNewPerformBackupTask(basePath)?.Task.ContinueWith(x =>
            {
                // Only a successful run triggers the call, and only for an
                // IELocalBackupExplorerFSI; other explorer types get no call.
                if (x.Status == TaskStatus.RanToCompletion)
                    (explorer as IELocalBackupExplorerFSI)?.OnBackupCancelled();
            });
        }

        #endregion
    }
}
