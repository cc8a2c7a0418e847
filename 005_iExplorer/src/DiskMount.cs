/*
 * Exposes an item from a device or a backup as a Windows drive through a CallbackFileSystem. Each
 * DiskMount owns one storage object whose callbacks resolve drive paths to descendants of its
 * item, read and write bytes through those items, and hand out integer handles that map back to
 * them. MountFSI checks for the driver, may ask whether to auto-mount, checks the demo quota and
 * then starts the cached MountTask, which creates the storage, picks a drive letter and mounts.
 * The library's mount and unmount callbacks then set Status, which raises the dependent property
 * notifications. The static ActiveMounts dictionary is shared by the unmount helpers, the
 * drive-letter search and a 90-second polling timer, and unregistered use charges each read and
 * write against a saved byte quota.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using CallbackFS;
using Humanizer;
using iExplorer.Actions;
using iExplorer.Disk_Mounting;
using iExplorer.Properties;
using iExplorer.Tasks;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;
using IDeviceLibrary;
using Microsoft.Win32;
using SharpRaven.Data;

namespace iExplorer
    {
        /// <summary>
        /// One instance per mounted item. The constructor is private, so instances come only from
        /// MountFSI, and creating one registers it in ActiveMounts and sets the item's Mount
        /// back-reference.
        /// </summary>
        public class DiskMount : INotifyPropertyChanged
        {
            /// <summary>
            /// The item whose subtree appears as the drive root. Every callback resolves
            /// drive-relative paths against it through FindMountableDecendantWithPath.
            /// </summary>
            public FileSystemItem Fsi;
            /// <summary>
            /// Holds directories the system has listed through CbFsEnumerateDirectory.
            /// NotifyDirectoryChange reports changes only for items found in this bag, and the
            /// enumerate callback skips adding a directory that is already present.
            /// </summary>
            public ConcurrentBag<FileSystemItem> EnumeratedDirectories { get; } = new ConcurrentBag<FileSystemItem>();

            /// <summary>
            /// A counter shared by all mounts for file handle numbers. It is incremented before
            /// each use, so the first handle issued in a process is 101, and the numbers only grow.
            /// </summary>
            private static long CurrentMountNumber { get; set; } = 100;

            /// <summary>
            /// Life cycle: Created, then Mounting (set in Mount), Mounted (set in CbFsMount),
            /// Unmounting (set in Unmount) and Unmounted (set in CbFsUnmount). Error is set when
            /// the mount task faults, and Mount accepts only Created, Unmounted or Error as a
            /// starting state.
            /// </summary>
            public enum MountStatus
            {
                Created,
                Mounting,
                Mounted,
                Unmounting,
                Unmounted,
                Error
            }

            private MountStatus _status;

            /// <summary>
            /// The setter ignores an unchanged value. Otherwise it raises change notifications for
            /// the properties computed from Status and for MountTask, refreshes the item's
            /// bindings, and raises Status itself last.
            /// </summary>
            public MountStatus Status
            {
                get => _status;
                set
                {
                    if (_status == value) return;
                    _status = value;
                    OnPropertyChanged(nameof(MountingOrUnmountingInProgress));
                    OnPropertyChanged(nameof(CanUnmount));
                    OnPropertyChanged(nameof(ContextMenuActionString));
                    OnPropertyChanged(nameof(MountTask));
                    OnStatusChanged();
                    OnPropertyChanged(nameof(Status));
                }
            }

            /// <summary>
            /// The item's mount toggle and its preview button color both depend on this mount's
            /// status, so each status change asks the item to re-read them.
            /// </summary>
            private void OnStatusChanged()
            {
                Fsi?.OnPropertyChanged(nameof(FileSystemItem.ToggleMountWillMount));
                Fsi.OnPropertyChanged(nameof(FileSystemItem.PreviewDetail_BtnMountBackgroundColor));
            }

            private CallbackFileSystem _cbfs;

            /// <summary>
            /// Assigned once, in the constructor. Each mount cycle creates and deletes storage on
            /// this same object instead of replacing it.
            /// </summary>
            private CallbackFileSystem Cbfs
            {
                get => _cbfs;
                set
                {
                    if (Equals(_cbfs, value)) return;
                    _cbfs = value;
                    OnPropertyChanged(nameof(MountTask));
                    OnPropertyChanged(nameof(Cbfs));
                }
            }

            private string _mountDrivePath;

            /// <summary>
            /// Holds the drive path passed to AddMountingPoint, such as "G:". MountedDriveLetters
            /// and IsMountedDrive read it through ActiveMounts.
            /// </summary>
            private string MountDrivePath
            {
                get => _mountDrivePath;
                set
                {
                    // Compares ordinally, so "g:" and "G:" count as different values and setting
                    // one over the other raises a change.
                    if (string.Equals(_mountDrivePath, value, StringComparison.Ordinal)) return;
                    _mountDrivePath = value;
                    OnPropertyChanged(nameof(MountDrivePath));
                }
            }

            /// <summary>
            /// A constant switch read by Log. While it returns false, none of the callback tracing
            /// produces output.
            /// </summary>
            public static bool PrintFuncNames
            {
                get { return false; }
            }

            /// <summary>
            /// Tracing helper used by every callback. Its output goes to the console only when
            /// PrintFuncNames is true.
            /// </summary>
            public static void Log(string str)
            {
                if (PrintFuncNames)
                    Console.WriteLine(str);
            }

            /// <summary>
            /// Guards PollingInfoTree. The polling timer thread replaces that tree, and the create
            /// and rename callbacks edit it from library threads.
            /// </summary>
            private object _infoTreeLock = new object();
            private FSIInfo _pollingInfoTree;

            /// <summary>
            /// A snapshot of the item tree taken at the last poll. It stays null until polling has
            /// run, and the create and rename callbacks then skip updating it.
            /// </summary>
            [SuppressMessage("ReSharper", "ConvertToAutoProperty")]
            private FSIInfo PollingInfoTree
            {
                get => _pollingInfoTree;
                set
                {
                    if (Equals(_pollingInfoTree, value)) return;
                    _pollingInfoTree = value;
                    OnPropertyChanged(nameof(PollingInfoTree));
                }
            }

            /// <summary>
            /// Gives the item of each active mount, or null when ActiveMounts itself is null.
            /// </summary>
            public static IEnumerable<FileSystemItem> MountedFSIs => ActiveMounts?.Values?.Select(x => x?.Fsi);

            /// <summary>
            /// Gives the upper-cased first character of each active mount's drive path, so "g:"
            /// yields 'G'. Mounts with no path yet are skipped.
            /// </summary>
            public static IEnumerable<char> MountedDriveLetters =>
                    ActiveMounts?.Values?.Where(x => !string.IsNullOrWhiteSpace(x?.MountDrivePath)).Select(
                            x => x.MountDrivePath.ToUpper()[0]);

            /// <summary>
            /// Keyed by the item's DisplayPath. TryAdd keeps the first entry for a path, so a later
            /// add under the same path leaves the existing mount listed.
            /// </summary>
            public static ConcurrentDictionary<string, DiskMount> ActiveMounts { get; set; } =
                    new ConcurrentDictionary<string, DiskMount>();

            /// <summary>
            /// The demo quota. Humanizer's megabyte is 1024 × 1024 bytes, so this is 150 ×
            /// 1,048,576 = 157,286,400 bytes.
            /// </summary>
            public static double FreeModeMaxBytes => 150.Megabytes().Bytes;

            /// <summary>
            /// Loaded from saved settings when the class is first used, so the transferred count
            /// carries over between runs of the program.
            /// </summary>
            private static double _freeModeBytesTransferred = Settings.Default.DiskMountFreeModeByteCount;

            /// <summary>
            /// Each set writes the value to settings and saves them to disk. The cast to ulong
            /// drops any fraction, so 10.7 bytes is stored as 10.
            /// </summary>
            public static double FreeModeBytesTransferred
            {
                get => _freeModeBytesTransferred;
                set
                {
                    _freeModeBytesTransferred = value;
                    Settings.Default.DiskMountFreeModeByteCount = (ulong) _freeModeBytesTransferred;
                    Settings.Default.Save();
                }
            }

            /// <summary>
            /// True only for an unregistered copy whose count has reached the quota. A count of
            /// exactly 157,286,400 bytes already counts as exceeded.
            /// </summary>
            public static bool HasExceededDemoByteUsage =>
                    !RegistrationManager.AppIsRegistered && FreeModeBytesTransferred >= FreeModeMaxBytes;

            /// <summary>
            /// The key passed to CallbackFileSystem.SetRegistrationKey by the first constructor to
            /// run in the process.
            /// </summary>
            private string CBFSRegKey =>
                    "CBFS_REGISTRATION_KEY_PLACEHOLDER";

            private string CBFSDemoRegKey =>
                    "CBFS_DEMO_REGISTRATION_KEY_PLACEHOLDER";

            /// <summary>
            /// Makes sure the registration key is set only once per process, by the first DiskMount
            /// created.
            /// </summary>
            private static bool hasSetRegKey = false;

            /// <summary>
            /// The module identifier passed to GetModuleStatus when checking whether the driver is
            /// installed.
            /// </summary>
            private static string CbfsGUID = "7FD8B0C1-CDDA-4B4D-A577-B2E3570EA3A3";

            /// <summary>
            /// A single polling timer for the whole process. The first mount that starts polling
            /// creates it, and later mounts keep using it.
            /// </summary>
            private static Timer _changePollingTimer = null;

            /// <summary>
            /// Lets a timer tick return at once when the previous poll is still running.
            /// </summary>
            private static object PollLock = new object();

            [field: NonSerialized]
            public event PropertyChangedEventHandler PropertyChanged;

            public virtual void OnPropertyChanged(string propertyName)
            {
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
            }

            /// <summary>
            /// Registers the mount and links the item before the storage object exists. It sets the
            /// registration key once, then wires each library callback to this instance's methods
            /// and asks for a callback thread pool of one; each callback also locks on this.
            /// </summary>
            private DiskMount(FileSystemItem fsi)
            {
                    Fsi = fsi;
                    // MountFSI follows this back-reference to restart an existing mount instead of
                    // building a second one.
                    fsi.Mount = this;
                    ActiveMounts.TryAdd(fsi.DisplayPath, this);
                    if (!hasSetRegKey)
                    {
                            CallbackFileSystem.SetRegistrationKey(CBFSRegKey);
                            hasSetRegKey = true;
                    }

                    Cbfs = new CallbackFileSystem
                    {
                        ThreadPoolSize = 1,
                        OnMount = CbFsMount,
                        OnUnmount = CbFsUnmount,
                        OnGetVolumeSize = CbFsGetVolumeSize,
                        OnGetVolumeLabel = CbFsGetVolumeLabel,
                        OnSetVolumeLabel = CbFsSetVolumeLabel,
                        OnGetVolumeId = CbFsGetVolumeId,
                        OnOpenVolume = CbFsOpenVolume,
                        OnCloseVolume = CbFsCloseVolume,
                        OnCreateFile = CbFsCreateFile,
                        OnOpenFile = CbFsOpenFile,
                        OnCloseFile = CbFsCloseFile,
                        OnGetFileInfo = CbFsGetFileInfo,
                        OnEnumerateDirectory = CbFsEnumerateDirectory,
                        OnCloseEnumeration = CbFsCloseEnumeration,
                        OnSetAllocationSize = CbFsSetAllocationSize,
                        OnSetEndOfFile = CbFsSetEndOfFile,
                        OnSetFileAttributes = CbFsSetFileAttributes,
                        OnCanFileBeDeleted = CbFsCanFileBeDeleted,
                        OnDeleteFile = CbFsDeleteFile,
                        OnRenameOrMoveFile = CbFsRenameOrMoveFile,
                        OnReadFile = CbFsReadFile,
                        OnWriteFile = CbFsWriteFile,
                        OnIsDirectoryEmpty = CbFsIsDirectoryEmpty,
                        OnStorageEjected = CbFsOnEjectStorage
                    };
            }

            /// <summary>
            /// Scans E through Y only. A letter counts as taken when any DriveInfo root starts with
            /// it or a mount of this program holds it. Throws when all of them are in use.
            /// </summary>
            public static char GetFirstAvailableDriveLetter()
            {
                    // The drive list is read once, so a drive that appears during the scan is not
                    // taken into account.
                    var driveInfos = DriveInfo.GetDrives();
                    // The test excludes 'Z'. With C:, D: and E: present and F: already mounted
                    // here, the loop skips E and F and returns 'G'.
                    for (var rtn = 'E'; rtn < 'Z'; rtn++)
                    {
                            if (driveInfos.Any(x => x.RootDirectory.ToString().ToUpper()[0] == rtn) ||
                                MountedDriveLetters.Contains(rtn))
                                    continue;

                            return rtn;
                    }

                    throw new Exception("no available drive letters found");
            }

            /// <summary>
            /// Runs inside MountTask's IETask, and any exception faults that task. The steps run in
            /// order: set Status, create storage, record the drive path, add the mounting point,
            /// then mount media. Mounted is set later, by CbFsMount.
            /// </summary>
            private void Mount(string mountPoint = null)
            {
                    // Throwing here faults the task, and the continuation in MountTask then sets
                    // Error.
                    if (!Status.In(MountStatus.Created, MountStatus.Unmounted, MountStatus.Error))
                            throw new Exception("Mount has already been mounted");

                    Status = MountStatus.Mounting;
                    // A remount of an item is listed again (Unmount took it out of ActiveMounts).
                    ActiveMounts.TryAdd(Fsi.DisplayPath, this);

                    // When no mount point is given a letter is chosen, so 'G' becomes "G:". The
                    // search runs before this mount records its own path, so the mount does not
                    // block its own letter.
                    mountPoint = mountPoint ?? $"{GetFirstAvailableDriveLetter()}:";
                    Cbfs.CreateStorage();
                    // The path is recorded before AddMountingPoint, so a mount that starts at the
                    // same time already sees this letter as taken.
                    MountDrivePath = mountPoint;
                    Cbfs.AddMountingPoint(mountPoint);
                    Cbfs.MountMedia(0);
                    // Starts the shared polling timer. Once it exists, later calls do nothing.
                    StartPollingForDevicePathChanges();
            }

            private void CheckIfUnmountWorked()
            {
            }

            /// <summary>
            /// Every failure, including a call made while not Mounted, appears as a snack message
            /// and is not rethrown. Unmounted arrives later, through CbFsUnmount.
            /// </summary>
            public void Unmount(bool forceUnmount = true, bool disableAutomount = false)
            {
                    Log("Unmount: " + Fsi.DisplayPath);
                    try
                    {
                            if (!CanUnmount)
                                    throw new Exception($"Cannot unmount with status '{Status}'");

                            Status = MountStatus.Unmounting;
                            // Dropping the cache drops the finished MountTask, so the next
                            // MountFSI builds a new task for this instance.
                            Cache.Clear();
                            Cbfs.DeleteStorage(true);
                            DiskMount removed;
                            // Removal comes after storage deletion. If DeleteStorage throws, the
                            // mount stays in ActiveMounts.
                            ActiveMounts.TryRemove(Fsi.DisplayPath, out removed);
                    }
                    catch (Exception e)
                    {
                            Snack.QueueMessage(e);
                    }

                    // This check runs whether or not the unmount succeeded, and only for items
                    // that are on the auto-mount list.
                    if (disableAutomount && AutoDiskMount.AutoMountItemStrings.Contains(Fsi.AutoMountSettingsString))
                    {
                            AutoDiskMount.SetAutoMount(Fsi, false);
                            Snack.QueueMessage($"Auto-Mounting disabled for: '{Fsi.DisplayPath}'");
                    }
            }

            /// <summary>
            /// Declared async void, so exceptions raised after an await do not reach the caller.
            /// The order is: reuse an existing mount, check that the item is mountable, install the
            /// driver, ask about auto-mount, check the quota, show the demo dialog, then create and
            /// mount.
            /// </summary>
            public static async void MountFSI(FileSystemItem fsi, bool promptForAutomount = true)
            {
                    if (fsi?.Mount != null)
                    {
                            // A known mount skips the driver check, the prompt and the quota
                            // check, and just starts its cached task.
                            fsi.Mount.MountTask.Start();
                            return;
                    }

                    if (fsi?.IsMountable != true)
                            return;

                    // Ends the request when the driver is missing and the user declines, or when
                    // installing it fails.
                    if (!await InstallCBFSIfNecessary())
                            return;

                    /*
                     * Ask to mount with automount option
                     */
                    Task<Alert.Result> promptTask = promptForAutomount ? PromptUserForAlwaysAutomounting(fsi) : null;
                    // A null prompt means no question was asked, and mounting goes ahead without
                    // changing auto-mount. The Other button enables auto-mount, Confirm disables
                    // it, and Cancel aborts. Awaited: a wait would hold the UI thread (the Mount
                    // menu item's) that the question is answered on.
                    if (promptTask != null) await promptTask;
                    if (promptTask?.Result == Alert.Result.OtherButton)
                            AutoDiskMount.SetAutoMount(fsi, true);

                    if (promptTask?.Result == Alert.Result.ConfirmButton)
                            AutoDiskMount.SetAutoMount(fsi, false);

                    if (promptTask?.Result == Alert.Result.CancelButton)
                            return;

                    // The alert is shown only outside silent mode, but the return on the next
                    // check stops mounting in both modes.
                    if (HasExceededDemoByteUsage && !App.IsSilentMode)
                            new Alert
                            {
                                Title = "Please Register iExplorer",
                                Text =
                                        "The demo of iExplorer only allows 150 MB total to be transfered from your device in the disk mounting mode.  You have already exceeded that quota.  Please register iExplorer to use this feature again."
                            }.Show();

                    if (HasExceededDemoByteUsage) return;

                    // Unregistered copies see the demo dialog, which
                    // AssertDataTransferRequiresRegitration keeps updated with the bytes used.
                    if (!App.IsSilentMode && RegistrationManager.AppIsNotRegistered)
                            DiskMountDemoModeDialog.ShowThreadSafe();

                    (fsi.Mount ?? new DiskMount(fsi)).MountTask.Start();
            }

            /// <summary>
            /// Returns null, meaning "do not ask", when auto-mount is already configured for the
            /// item, the item belongs to a backup or it is on no device (a backup's photos: no
            /// entry can name it, and a null entry broke the auto-mount list).
            /// </summary>
            private static Task<Alert.Result> PromptUserForAlwaysAutomounting(FileSystemItem fsi)
            {
                    if (fsi.AutoMountSettingsString == null ||
                        AutoDiskMount.AutoMountItemStrings.Contains(fsi.AutoMountSettingsString)) return null;

                    if (fsi.FSIType.In(FSItemType.DeviceBackupRoot, FSItemType.DeviceBackupExplorer,
                            FSItemType.DeviceBackupPath))
                            return null;

                    return new Alert
                    {
                            Title = "Automatically Mount?",
                            Text =
                                    "Would you like to mount this folder automatically whenever iExplorer is running and the device is connected or just this once?",
                            ConfirmButtonText = "Mount only this once",
                            OtherButtonText = "Enable auto mounting",
                            ShowOtherButton = true,
                            ShowCancelButton = true
                    }.ShowAsync();
            }

            /// <summary>
            /// A cache for this mount whose only entry used here is the MountTask. Clearing it is
            /// how a fresh task gets made.
            /// </summary>
            private DictionaryCache _cache = new DictionaryCache();

            private DictionaryCache Cache
            {
                get => _cache;
                set
                {
                    if (Equals(_cache, value)) return;
                    _cache = value;
                    OnPropertyChanged(nameof(Cache));
                }
            }

            /// <summary>
            /// True while Mount or Unmount has started and the library callback has not yet set the
            /// final state.
            /// </summary>
            public bool MountingOrUnmountingInProgress =>
                    Status.In(MountStatus.Mounting, MountStatus.Unmounting);

            /// <summary>
            /// Only Mounted allows Unmount. In any other state Unmount throws internally and shows
            /// a snack message.
            /// </summary>
            public bool CanUnmount => Status == MountStatus.Mounted;

            /// <summary>
            /// Created reads "Mounting..." because a DiskMount is created only just before its task
            /// starts.
            /// </summary>
            public string ContextMenuActionString
            {
                    get
                    {
                            switch (Status)
                            {
                                case MountStatus.Created:
                                case MountStatus.Mounting:
                                        return "Mounting...";
                                case MountStatus.Unmounted:
                                        return "Mount";
                                case MountStatus.Unmounting:
                                        return "Unmounting...";
                                case MountStatus.Mounted:
                                        return "Unmount";
                                case MountStatus.Error:
                                        return "Mount Error";
                                default:
                                        return "Mount";
                            }
                    }
            }

            [SuppressMessage("ReSharper", "ConvertToAutoPropertyWhenPossible")]
            [SuppressMessage("ReSharper", "ConvertToNullCoalescingCompoundAssignment")]
            public virtual IETask MountTask
            {
                    // Cached under a fixed key in the per-instance Cache, so every caller gets the
                    // same IETask until Unmount, CbFsUnmount or a failed mount clears the cache.
                    get
                    {
                            // A fixed key, so there is at most one cached task per instance.
                            var key = $"iExplorer.{nameof(DiskMount)}.{nameof(MountTask)}";
                            IETask rtn;
                            if (Cache.Contains(key))
                            {
                                    rtn = Cache.Retrieve<IETask>(key);
                            }
                            else
                            {
                                    // The task is built but not started; MountFSI calls Start on
                                    // it.
                                    rtn = new IETask(() => Mount(), $"mounting '{Fsi.DisplayName}'");
                                    // Runs only when Mount throws. It resets the state so the item
                                    // can be mounted again.
                                    rtn.Task.ContinueWith(t2 =>
                                    {
                                            Status = MountStatus.Error;
                                            // A mount may be tried again from Error: the next one
                                            // gets a new task and storage.
                                            Cache.Clear();
                                            // Removes whatever storage was created before the
                                            // failure, so the next Mount can call CreateStorage
                                            // again.
                                            Cbfs.DeleteStorage(true);
                                            Snack.QueueMessage(t2.Exception.Message);
                                    }, TaskContinuationOptions.OnlyOnFaulted);
                                    Cache.Store(key, rtn);
                            }

                            return rtn;
                    }
            }

            /// <summary>
            /// Looks the mount up by DisplayPath. An unknown path does nothing.
            /// </summary>
            public static void UnmountFSI(FileSystemItem fsi)
            {
                    DiskMount mount;
                    if (ActiveMounts.TryGetValue(fsi.DisplayPath, out mount))
                            mount?.Unmount();
            }

            /// <summary>
            /// ToList copies the matching mounts first, because each Unmount removes its own entry
            /// from ActiveMounts.
            /// </summary>
            public static void UnmountDevice(IEDeviceRootFSI devRootFSI)
            {
                    ActiveMounts.Values.Where(x => x.Fsi.DeviceRootFSI == devRootFSI).ToList()
                            .ForEach(x => x.Unmount());
            }

            /// <summary>
            /// Uses a copy for the same reason. Each mount's failures become separate snack
            /// messages, and the loop goes on to the next mount.
            /// </summary>
            public static void UnmountAll()
            {
                    ActiveMounts.Values.ToList().ForEach(x => x.Unmount());
            }

            /// <summary>
            /// Trailing separators are trimmed, so "G:\" and "G:/" both match the stored "G:". The
            /// comparison is case-sensitive, so "g:" does not match.
            /// </summary>
            public static bool IsMountedDrive(string drivePath)
            {
                    drivePath = drivePath.TrimEnd(
                            new[] {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar});
                    return ActiveMounts.Values.Any(x => x.MountDrivePath == drivePath);
            }

            /// <summary>
            /// Asks the library for the module's status. Any exception counts as not installed.
            /// </summary>
            public static bool IsCBFSInstalled()
            {
                    try
                    {
                            var isInstalled = false;
                            int outService = 0, outDriver = 0;
                            SERVICE_STATUS ss = new SERVICE_STATUS();
                            CallbackFileSystem.GetModuleStatus(CbfsGUID, 1, ref isInstalled, ref outService,
                                    ref outDriver, ref ss);
                            return isInstalled;
                    }
                    catch
                    {
                            return false;
                    }
            }

            /// <summary>
            /// Returns true at once when the driver is present. Otherwise it asks, installs on
            /// confirm, and returns false on decline or after showing an install failure.
            /// </summary>
            public static async Task<bool> InstallCBFSIfNecessary()
            {
                    if (IsCBFSInstalled()) return true;
                    var result = await new Alert
                    {
                            Title = "Driver Installation Required",
                            Text =
                                    "To enable iExplorer's disk mounting features you must install EldoS's Callback File System driver. Would you like to install this now?",
                            ShowCancelButton = true
                    }.ShowAsync();

                    if (result != Alert.Result.ConfirmButton) return false;

                    try
                    {
                            CBFSInstaller.Install();
                            return true;
                    }
                    catch (Exception e)
                    {
                            Snack.QueueMessage(e, true);
                            await new Alert
                            {
                                Title = "Driver Install Failed",
                                Text =
                                        $"An error occurred while attempting to install the Callback File System driver.\r\n\r\n{e.Message}"
                            }.ShowAsync();
                            return false;
                    }
            }

            /// <summary>
            /// Maps the handle numbers given to the system as FileHandleContext back to items.
            /// Create and open add entries, read and end-of-file look them up, and close removes
            /// them.
            /// </summary>
            private ConcurrentDictionary<long, FileSystemItem> FileHandleLookup =
                    new ConcurrentDictionary<long, FileSystemItem>();

            /// <summary>
            /// Library callback that runs once MountMedia has completed. It sets Mounted and opens
            /// the new drive in Explorer when a main window exists outside silent mode.
            /// </summary>
            private void CbFsMount(object sender)
            {
                    Log("CbFsMount: " + Fsi.DisplayPath);
                    lock (this)
                    {
                            Status = MountStatus.Mounted;
                            Snack.QueueMessage($"'{Fsi.DisplayPath}' successfully mounted to file system");
                            if (IEMainWindow.ActiveWindow != null && !App.IsSilentMode)
                                    MPUtilities.OpenInWindowsExplorer(MountDrivePath);
                    }
            }

            /// <summary>
            /// Clears the cache so a later MountFSI builds a new mount task for this same instance.
            /// </summary>
            private void CbFsUnmount(object sender)
            {
                    Log("CbFsUnmount: " + Fsi.DisplayPath);
                    lock (this)
                    {
                            Status = MountStatus.Unmounted;
                            Cache.Clear();
                            Snack.QueueMessage($"'{Fsi.DisplayPath}' unmounted from file system");
                    }
            }

            /// <summary>
            /// Sizes are given in sectors, so byte counts are divided by the library's sector size:
            /// 1,048,576 bytes with 512-byte sectors gives 2048 sectors. Inside a backup, the
            /// volume is the backup's size with no free space.
            /// </summary>
            private void CbFsGetVolumeSize(object sender, ref long TotalNumberOfSectors,
                    ref long NumberOfFreeSectors)
            {
                    Log("CbFsGetVolumeSize: " + Fsi.DisplayPath);
                    lock (this)
                    {
                            if (Fsi.BackupRootFSI?.Backup != null && Fsi.Ancestry.Contains(Fsi.BackupRootFSI))
                            {
                                    NumberOfFreeSectors = 0;
                                    TotalNumberOfSectors =
                                            (long) (Fsi.BackupRootFSI?.Backup.BackupSize?.Bytes ?? 0) /
                                            (long) Cbfs.SectorSize;
                                    return;
                            }

                            // With no device, the size values are left as the library passed them
                            // in.
                            if (Fsi.DeviceRootFSI?.Device == null) return;
                            NumberOfFreeSectors = Fsi.DeviceRootFSI.Device.getFreeDeviceCapacity() /
                                                  (long) Cbfs.SectorSize;
                            TotalNumberOfSectors =
                                    (long) Fsi.DeviceRootFSI.Device.TotalDeviceCapacity / (long) Cbfs.SectorSize;
                    }
            }

            private void CbFsGetVolumeLabel(object sender, ref string VolumeLabel)
            {
                    Log("CbFsGetVolumeLabel: " + Fsi.DisplayPath);
                    lock (this)
                    {
                            VolumeLabel = Fsi.MontedVolumeLabel;
                            Log("CbFsGetVolumeLabel$: Volume Label - " + Fsi.MontedVolumeLabel + " ");
                    }
            }

            /// <summary>
            /// A zero context means no handle was issued, and unknown numbers are ignored. Each
            /// issued handle releases its item's file reference once.
            /// </summary>
            private void CbFsCloseFile(object sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext)
            {
                    Log("CbFsCloseFile: " + Fsi.DisplayPath + " - " + FileInfo.FileName);
                    lock (this)
                    {
                            if (FileHandleContext.Equals(IntPtr.Zero)) return;
                            var fsi = FileHandleLookup.ContainsKey(FileHandleContext.ToInt64())
                                    ? FileHandleLookup[FileHandleContext.ToInt64()]
                                    : null;
                            if (fsi == null) return;
                            FileHandleLookup.TryRemove(FileHandleContext.ToInt64(), out fsi);
                            fsi.CloseFileRef();
                    }
            }

            private void CbFsSetVolumeLabel(object sender, string VolumeLabel)
            {
                    Log("CbFsSetVolumeLabel: " + Fsi.DisplayPath + " - " + VolumeLabel);
            }

            private void CbFsGetVolumeId(object sender, ref uint VolumeID)
            {
                    Log("GetVolumeID: " + Fsi.DisplayPath);
                    lock (this)
                    {
                            // The volume id is the string hash of DisplayPath cast to uint, so a
                            // negative hash wraps around; -1 becomes 4,294,967,295.
                            VolumeID = (uint) Fsi.DisplayPath.GetHashCode();
                            Log($"GetVolumeID$: VolumeID - {VolumeID}");
                    }
            }

            private void CbFsOpenVolume(object sender)
            {
                    Log("OpenVolume: " + Fsi.DisplayPath);
            }

            private void CbFsCloseVolume(object sender)
            {
                    Log("CloseVolume: " + Fsi.DisplayPath);
            }

            /// <summary>
            /// Files and folders can be created only under a device path item that accepts drops.
            /// There the path is made on the item, a handle is issued, and the new item is added to
            /// the polling snapshot; for other item types the handle is left as passed.
            /// </summary>
            private void CbFsCreateFile(object sender, string FileName, uint DesiredAccess, uint fileAttributes,
                    uint ShareMode, ref IntPtr FileHandleContext)
            {
                    Log("CbFsCreateFile: " + Fsi.DisplayPath + " - " + FileName);
                    lock (this)
                    {
                            // Drive paths arrive with backslashes, while item paths use forward
                            // slashes.
                            FileName = FileName.Replace('\\', '/');
                            if (Fsi.FSIType == FSItemType.DevicePath)
                            {
                                    var pfsi = (IEDevicePathFSI) Fsi;
                                    if (pfsi.AcceptsDrop)
                                    {
                                            // Tests the directory bit of the Windows file
                                            // attributes to decide between creating a folder and
                                            // creating a file.
                                            var isDirectory = (fileAttributes & 0x00000010) != 0;
                                            IEDevicePathFSI newPath = pfsi.CreatePaths(FileName, isDirectory);
                                            CurrentMountNumber++;
                                            FileHandleLookup.TryAdd(CurrentMountNumber, newPath);
                                            FileHandleContext = new IntPtr(CurrentMountNumber);
                                            lock (_infoTreeLock)
                                            {
                                                    PollingInfoTree?.AddDescendant(newPath, FileName);
                                            }
                                            return;
                                    }

                                    // A zero handle, which CbFsCloseFile later ignores.
                                    FileHandleContext = IntPtr.Zero;
                            }
                    }
            }

            /// <summary>
            /// Each open takes a new handle number and a read reference on the item, which
            /// CbFsCloseFile releases. The first open in a process gets handle 101.
            /// </summary>
            private void CbFsOpenFile(object sender, string FileName, uint DesiredAccess, uint ShareMode,
                    ref IntPtr FileHandleContext)
            {
                    Log("CbFsOpenFile: " + Fsi.DisplayPath + " - " + FileName);
                    lock (this)
                    {
                            var openFsi = Fsi.FindMountableDecendantWithPath(FileName);

                            CurrentMountNumber++;
                            openFsi.OpenFileRef(OpenMode.Read);
                            FileHandleLookup.TryAdd(CurrentMountNumber, openFsi);
                            FileHandleContext = new IntPtr(CurrentMountNumber);
                    }
            }

            /// <summary>
            /// FileExists is false when the path resolves to no item. The allocation size equals
            /// the length, and a missing length counts as 0; creation and access times are
            /// DateTime.MinValue, and the write time falls back to it.
            /// </summary>
            private void CbFsGetFileInfo(object sender, string FileName, ref bool FileExists,
                    ref DateTime CreationTime, ref DateTime LastAccessTime, ref DateTime LastWriteTime,
                    ref long EndOfFile, ref long AllocationSize, ref CBFS_LARGE_INTEGER FileId,
                    ref uint FileAttributes, ref string LongFileName, ref ushort LongFileNameLength)
            {
                    Log("GetFileInfo: " + Fsi.DisplayPath + " - " + FileName);
                    lock (this)
                    {
                            var info = Fsi.FindMountableDecendantWithPath(FileName);
                            FileExists = info != null;
                            if (!FileExists) return;
                            EndOfFile = AllocationSize = (long) (info.FileLength ?? 0);
                            CreationTime = DateTime.MinValue;
                            LastAccessTime = DateTime.MinValue;
                            LastWriteTime = info.DateModified ?? DateTime.MinValue;
                            LongFileName = FileName;
                            FileAttributes = info.MountedFileAttributes;
                            Log($"GetFileInfo$: AllocationSize - {AllocationSize}");
                    }
            }

            /// <summary>
            /// The library calls this repeatedly, getting one entry per call. On the first call the
            /// context is zero, so the directory is resolved and recorded and a GCHandle to a new
            /// context is passed back; later calls recover the context from that pointer, and
            /// CbFsCloseEnumeration frees it.
            /// </summary>
            private void CbFsEnumerateDirectory(object sender, CbFsFileInfo DirectoryInfo,
                    ref IntPtr EnumerationContext, string Mask, int Index, bool Restart, ref bool FileFound,
                    ref string FileName, ref ushort FileNameLength, ref string ShortFileName,
                    ref byte ShortFileNameLength, ref DateTime CreationTime, ref DateTime LastAccessTime,
                    ref DateTime LastWriteTime, ref long EndOfFile, ref long AllocationSize,
                    ref CBFS_LARGE_INTEGER FileId, ref uint FileAttributes)
            {
                    Log("CbFsEnumerateDirectory: " + Fsi.DisplayPath + " - " + DirectoryInfo?.FileName);
                    lock (this)
                    {
                            DirectoryEnumerationContext ctx;

                            if (EnumerationContext.Equals(IntPtr.Zero))
                            {
                                    var parent = Fsi.FindMountableDecendantWithPath(DirectoryInfo?.FileName);
                                    if (!EnumeratedDirectories.Contains(parent))
                                            EnumeratedDirectories.Add(parent);
                                    ctx = new DirectoryEnumerationContext(parent, Mask);

                                    var PContext = GCHandle.Alloc(ctx);
                                    EnumerationContext = GCHandle.ToIntPtr(PContext);
                            }
                            else
                            {
                                    ctx = GCHandle.FromIntPtr(EnumerationContext).Target as
                                            DirectoryEnumerationContext;
                            }

                            // Restart rewinds the listing to its first entry.
                            if (Restart)
                                    ctx.CurrentIndex = 0;

                            var info = ctx.GetNextFileInfo();
                            // The assignment sits inside the test: FileFound becomes false once
                            // the entries run out, and that ends the listing.
                            if (FileFound = info != null)
                            {
                                    FileName = info.MountedRelativePath;
                                    // Convert.ToUInt16 throws for a name longer than 65,535
                                    // characters.
                                    FileNameLength = Convert.ToUInt16(info.MountedRelativePath.Length);
                                    CreationTime = DateTime.MinValue;
                                    LastAccessTime = DateTime.MinValue;
                                    LastWriteTime = info.DateModified ?? DateTime.MinValue;
                                    // Directories report a size of zero, and a file with no known
                                    // length also reports zero.
                                    AllocationSize = EndOfFile = (long) (!info.IsDirectory ? info.FileLength ?? 0 : 0);
                                    FileId.QuadPart = 0;
                                    FileAttributes = info.MountedFileAttributes;
                            }
                    }
            }

            /// <summary>
            /// A zero context means enumeration never started, so only a log line is written.
            /// </summary>
            private void CbFsCloseEnumeration(object sender, CbFsFileInfo DirectoryInfo,
                    IntPtr EnumerationContext)
            {
                    lock (this)
                    {
                            if (EnumerationContext.Equals(IntPtr.Zero))
                            {
                                    Log("CloseEnumeration (null ctx): " + Fsi.DisplayPath.UriCombine(
                                            DirectoryInfo.FileName));
                                    return;
                            }

                            var PContext = GCHandle.FromIntPtr(EnumerationContext);
                            var ctx = PContext.Target as DirectoryEnumerationContext;
                            Log("CloseEnumeration: " + ctx.ParentFSI.DisplayPath);
                            // Freeing the GCHandle releases the context so the garbage collector
                            // can reclaim it.
                            if (PContext.IsAllocated) PContext.Free();
                    }
            }

            private void CbFsSetAllocationSize(object sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext,
                    long AllocationSize)
            {
                    /*
             * NOT IMPLEMENTED
             */
                    Log($"SetAllocationSize: {Fsi.DisplayPath} - {FileInfo.FileName} - {AllocationSize}");
            }

            /// <summary>
            /// Looks the handle up with the indexer, which throws for an unknown number. Only
            /// device path items take the new length.
            /// </summary>
            private void CbFsSetEndOfFile(object sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext,
                    long EndOfFile)
            {
                    Log($"SetEndOfFile - {FileInfo.FileName}, {EndOfFile} bytes");
                    lock (this)
                    {
                            var path = FileHandleLookup[FileHandleContext.ToInt64()] as IEDevicePathFSI;
                            if (path == null) return;
                            path.FileLength = (ulong) EndOfFile;
                    }
            }

            private void CbFsSetFileAttributes(object sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext,
                    DateTime CreationTime, DateTime LastAccessTime, DateTime LastWriteTime, uint Attributes)
            {
                    Log("SetFileAttributes");
                    lock (this)
                    {
                            var fsi = Fsi.FindMountableDecendantWithPath(FileInfo.FileName);
                    }
            }

            /// <summary>
            /// Deletion is allowed only when the path resolves to an item that allows removal. A
            /// path that does not resolve answers false.
            /// </summary>
            private void CbFsCanFileBeDeleted(object sender, CbFsFileInfo FileInfo, ref bool CanBeDeleted)
            {
                    Log("CbFsCanFileBeDeleted");

                    lock (this)
                    {
                            CanBeDeleted = Fsi.FindMountableDecendantWithPath(FileInfo.FileName)?.CanBeRemoved ??
                                           false;
                    }
            }

            /// <summary>
            /// Starts the delete action for a removable item. A missing or non-removable item is
            /// skipped without telling the library.
            /// </summary>
            private void CbFsDeleteFile(object sender, CbFsFileInfo FileInfo)
            {
                    Log("DeleteFile - " + FileInfo.FileName);

                    lock (this)
                    {
                            var fsi = Fsi.FindMountableDecendantWithPath(FileInfo.FileName);
                            if (fsi != null && fsi.CanBeRemoved)
                            {
                                    IEActionDelete da = new IEActionDelete(fsi);
                                    da.StartAction();
                            }
                    }
            }

            /// <summary>
            /// With the same parent folder this is a rename, for example "\a\x.txt" to "\a\y.txt".
            /// With a different parent it is a move, for example to "\b\x.txt", allowed only
            /// between device path items, after which the snapshot drops the old path and adds the
            /// new one.
            /// </summary>
            private void CbFsRenameOrMoveFile(object sender, CbFsFileInfo FileInfo, string NewFileName)
            {
                    Log("RenameOrMoveFile - " + FileInfo.FileName + " --> " + NewFileName);
                    var existingHead = Path.GetDirectoryName(FileInfo.FileName);
                    var newHead = Path.GetDirectoryName(NewFileName);
                    var newTail = Path.GetFileName(NewFileName);

                    var newParent = newHead;

                    lock (this)
                    {
                            var interestFsi = Fsi.FindMountableDecendantWithPath(FileInfo.FileName);
                            // Goes on when the item exists and either can be renamed or should
                            // move. Otherwise the request is dropped.
                            if ((interestFsi == null || !interestFsi.CanBeRenamed) &&
                                interestFsi?.ShouldMove != true) return;

                            if (existingHead == newHead)
                            {
                                    // An item that passed the check only through ShouldMove is not
                                    // renamed within the same folder.
                                    if (interestFsi.CanBeRenamed)
                                            interestFsi.RenameWithRelativePath(Path.GetFileName(newTail));
                                    return;
                            }

                            if (interestFsi.FSIType != FSItemType.DevicePath) return;

                            var currParent = Fsi.FindMountableDecendantWithPath(newParent);
                            if (currParent?.FSIType != FSItemType.DevicePath) return;
                            var pinterestFsi = (IEDevicePathFSI) interestFsi;
                            var pCurrParent = (IEDevicePathFSI) currParent;
                            pinterestFsi.MoveToParent(pCurrParent);
                            lock (_infoTreeLock)
                            {
                                    PollingInfoTree?.RemoveDescendant(FileInfo.FileName);
                                    PollingInfoTree?.AddDescendant(pinterestFsi, NewFileName);
                            }
                    }
            }

            /// <summary>
            /// Queued on the main window's dispatcher because the quota check calls it from library
            /// threads. With no active window, nothing happens.
            /// </summary>
            public static void UnmountAndShowRegDialog()
            {
                    IEMainWindow.ActiveWindow?.Dispatcher?.BeginInvoke(new Action(() =>
                    {
                            UnmountAll();
                            if (!App.IsSilentMode)
                                    IERegisterWindowDialog.Show(false, "Disk Mounting", null);
                            DiskMountDemoModeDialog.SharedInstance?.CloseThreadSafe();
                    }));
            }

            /// <summary>
            /// Quota is charged for the requested length before reading, even if fewer bytes come
            /// back. The bytes are copied to the start of Buffer, and BytesRead is their count, or
            /// 0 when the read returns null.
            /// </summary>
            private void CbFsReadFile(CallbackFileSystem sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext,
                    long Position, byte[] Buffer, int BytesToRead, ref int BytesRead)
            {
                    Log($"ReadFile - {FileInfo.FileName} ({Position}, {BytesToRead})");
                    lock (this)
                    {
                            BytesRead = 0;
                            // Set to zero first, so a refused transfer reports nothing read.
                            if (AssertDataTransferRequiresRegitration(BytesToRead))
                                    return;

                            // The indexer throws when the handle number is unknown.
                            var fsi = FileHandleLookup[FileHandleContext.ToInt64()];
                            // The item's own read: the older two-argument form gives nothing for
                            // backup, photo and local items.
                            var bytes = fsi.ReadBytes(Position, BytesToRead, true);
                            bytes?.CopyTo(Buffer, 0);
                            BytesRead = bytes != null ? bytes.Length : 0;
                            Log($"ReadFile - read {BytesRead}");
                    }
            }

            /// <summary>
            /// The quota check runs before the lock is taken. The item is found by file name rather
            /// than by handle, the whole Buffer is passed on, and BytesWritten is what WriteBytes
            /// returns, or 0 when there is no item.
            /// </summary>
            private void CbFsWriteFile(object sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext,
                    long Position, byte[] Buffer, int BytesToWrite, ref int BytesWritten)
            {
                    Log($"WriteFile - {FileInfo.FileName}  ({Position}, {BytesToWrite})");
                    BytesWritten = 0;
                    if (AssertDataTransferRequiresRegitration(BytesToWrite))
                            return;

                    lock (this)
                    {
                            var fsi = Fsi.FindMountableDecendantWithPath(FileInfo.FileName);

                            BytesWritten = fsi?.WriteBytes(Position, Buffer, true) ?? 0;
                    }
            }

            private void CbFsIsDirectoryEmpty(object Sender, string FileName, ref bool IsEmpty)
            {
                    Log("IsDirectoryEmpty - " + FileName);
                    lock (this)
                    {
                            var fsi = Fsi.FindMountableDecendantWithPath(FileName);
                            // A missing path or a non-directory counts as empty. Otherwise the
                            // directory is empty when it has no mounted children.
                            IsEmpty = (!fsi?.IsDirectory ?? true) || fsi.MountedChildren.ToList().Count == 0;
                    }
            }

            private void CbFsOnEjectStorage(object Sender)
            {
                    Log("CbFsOnEjectStorage");
            }

            /// <summary>
            /// Polling is opt-in through a value under the current user's registry key. A missing
            /// key or value, or a read error, means no polling, and errors are reported to the bug
            /// tracker.
            /// </summary>
            public static bool ShouldPoll
            {
                    get
                    {
                            try
                            {
                                    var value = Registry.CurrentUser.OpenSubKey("Software\\Selmelin\\iExplorer")
                                            ?.GetValue("PollMountedDevice");
                                    if (value != null)
                                            return Convert.ToBoolean(value);
                            }
                            catch (Exception e)
                            {
                                    BugTracker.CaptureException(e, ErrorLevel.Warning, null);
                            }

                            return false;
                    }
            }

            private static void StartPollingForDevicePathChanges()
            {
                    if (!ShouldPoll || _changePollingTimer != null) return;
                    // The first tick runs at once, then every 90,000 ms, which is 90 seconds.
                    _changePollingTimer = new Timer(PollForChangesCallback, null, 0, 90000);
            }

            private static void PollForChangesCallback(object state)
            {
                    Log("Start Polling");
                    // A tick that overlaps a running poll returns at once instead of waiting its
                    // turn.
                    if (!Monitor.TryEnter(PollLock)) return;
                    try
                    {
                            foreach (var mount in ActiveMounts.Values)
                                    mount.UpdateInfoTrees();
                    }
                    finally
                    {
                            Monitor.Exit(PollLock);
                    }

                    Log("End Polling");
            }

            /// <summary>
            /// Builds a fresh tree from the item, swaps it in, and compares it with the previous
            /// one; differences reach the drive through PollingChangeHandler. The whole exchange
            /// holds _infoTreeLock, so create and rename callbacks wait until it ends.
            /// </summary>
            private void UpdateInfoTrees()
            {
                    Log("Poll: " + Fsi.DisplayPath);
                    lock (_infoTreeLock)
                    {
                            var oldTree = PollingInfoTree;
                            PollingInfoTree = new FSIInfo(Fsi, null);
                            FSIInfo.CompareInfoTrees(oldTree, PollingInfoTree, PollingChangeHandler);
                    }

                    Log("End Poll: " + Fsi.DisplayPath);
            }

            /// <summary>
            /// Acts only while Mounted, and only for directories the system has listed. The drive
            /// path is the item's path with the root's prefix removed, made rooted and converted to
            /// backslashes.
            /// </summary>
            public void NotifyDirectoryChange(FileSystemItem fsi)
            {
                    if (Status != MountStatus.Mounted) return;
                    var path = "/".UriCombine(fsi.FullPath.Remove(0, Fsi.FullPath.Length)).Replace("/", "\\");
                    var isEnumerated = EnumeratedDirectories.Contains(fsi);
                    Log("NotifyDirectoryChange " + path + " " + (isEnumerated ? "" : "  --  ignored"));
                    if (isEnumerated)
                            Cbfs.NotifyDirectoryChange(path, CbFsNotifyFileAction.fanModified, false);
            }

            /// <summary>
            /// Passes the changed item's path and the matching action to the library.
            /// </summary>
            private void PollingChangeHandler(FSIInfo info, FSIInfo.ChangeType change)
            {
                    Cbfs.NotifyDirectoryChange(info.FullPath, CbFSNotifyFileActionWithChangeType(change), false);
            }

            /// <summary>
            /// Modified and any other type map to fanModified, so an unknown change still makes the
            /// system refresh.
            /// </summary>
            public static CbFsNotifyFileAction CbFSNotifyFileActionWithChangeType(FSIInfo.ChangeType ct)
            {
                    switch (ct)
                    {
                        case FSIInfo.ChangeType.Added:
                                return CbFsNotifyFileAction.fanAdded;
                        case FSIInfo.ChangeType.Deleted:
                                return CbFsNotifyFileAction.fanRemoved;
                        case FSIInfo.ChangeType.Modified:
                        default:
                                return CbFsNotifyFileAction.fanModified;
                    }
            }

            /// <summary>
            /// Returns true when the caller must stop. An unregistered copy adds the length first,
            /// so the request that crosses the quota is itself refused: at 157,000,000 bytes, a
            /// 300,000-byte read raises the count to 157,300,000, above 157,286,400, and unmounts
            /// everything.
            /// </summary>
            public bool AssertDataTransferRequiresRegitration(double lengthToTransfer = 0)
            {
                    if (RegistrationManager.AppIsRegistered) return false;

                    FreeModeBytesTransferred += lengthToTransfer;
                    // Keeps the open demo dialog's byte counter in step with the saved total.
                    if (DiskMountDemoModeDialog.SharedInstance != null)
                            DiskMountDemoModeDialog.SharedInstance.BytesUsed = FreeModeBytesTransferred;

                    if (HasExceededDemoByteUsage)
                    {
                            UnmountAndShowRegDialog();
                            return true;
                    }

                    return false;
            }
        }
    }
