// The newer half of the base of all items (the older half is src/IEFileSystemItem.cs, the same class):
// children loaded by a task into a ConcurrentBag, file reads that keep a file open, the preview and
// navbar members the newer items override. Written from the items that override them and their callers.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Media.Imaging;
using Humanizer;
using Humanizer.Bytes;
using System.Threading.Tasks;
using System.Windows.Media;
using iExplorer.Lib;
using iExplorer.Tasks;
using iExplorer.Utilities;
using IDeviceLibrary;

namespace iExplorer
{
    public abstract partial class FileSystemItem
    {
        private bool _isReadOnly;
        private IETask _loadChildrenTask;
        private readonly object _loadChildrenTaskLock = new object();
        private bool _isEditingInNavbar;
        private DiskMount _mount;
        private Task<string> _cacheFileTask;
        private readonly object _cacheFileTaskLock = new object();

        /// <summary>
        /// Values the item computes once and keeps (keyed by name).
        /// </summary>
        protected ObjectCacheAdapter Cache { get; } = new ObjectCacheAdapter();

        public IEFileSystemItemFolderOrFile FileOrFolder
        {
            get { return _fileOrFolder; }
            set { setupAsFileOrFolder(value == IEFileSystemItemFolderOrFile.Folder); }
        }

        /// <summary>
        /// The device item this one is on (null off a device).
        /// </summary>
        public IEDeviceRootFSI DeviceRootFSI
        {
            get { return GetDeviceRootFSI(); }
        }

        public static FileSystemItem FileSystemItemWithDisplayPath(string displayPath)
        {
            return GetFileSystemItemWithDisplayPath(displayPath);
        }

        public bool ContainsChildNamed(string name)
        {
            return HasChildWithDisplayName(name);
        }

        /// <summary>
        /// The newer items' constructor: an item that is browsed (isBrowsable) or that has children
        /// (addChildrenFromCtor: its children collections are made here) is a folder; others are
        /// files. The parent lists the item itself (its _RefreshChildren returns it).
        /// </summary>
        public FileSystemItem(FileSystemItem parent, FSItemType itemType, string displayName = null, bool isBrowsable = false, string formatGroup = null, bool addChildrenFromCtor = false)
            : this(parent, itemType, true)
        {
            _displayName = displayName;
            FormatGroup = formatGroup;
            setupAsFileOrFolder(isBrowsable || addChildrenFromCtor);
        }

        /// <summary>
        /// A topmost item whose parent is given by its ParentNode override.
        /// </summary>
        public FileSystemItem(FSItemType itemType, bool isFolderAndIsReal)
            : this(null, itemType, isFolderAndIsReal)
        {
        }

        /// <summary>
        /// The group the views show this item under (photo albums: "Album", "Moment", ...).
        /// </summary>
        public string FormatGroup { get; }

        /// <summary>
        /// Makes the item a folder (with empty children collections) or a file.
        /// </summary>
        protected void setupAsFileOrFolder(bool isDirectory)
        {
            _fileOrFolder = isDirectory ? IEFileSystemItemFolderOrFile.Folder : IEFileSystemItemFolderOrFile.File;
            if (isDirectory)
            {
                if (_children == null)
                {
                    _children = new ConcurrentBag<FileSystemItem>();
                }
                if (_navbarChildren == null)
                {
                    _navbarChildren = new List<FileSystemItem>();
                }
            }
        }

        public void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            NotifyPropertyChanged(propertyName);
        }

        #region Children

        public IEFSIChildrenLoadingStatus ChildrenLoadingStatus
        {
            get { return _childrenAreLoaded; }
            set
            {
                if (_childrenAreLoaded == value) return;
                _childrenAreLoaded = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Builds the children list; null when the item adds its children itself.
        /// </summary>
        internal virtual List<FileSystemItem> _RefreshChildren()
        {
            return null;
        }

        /// <summary>
        /// The task that loads the children through _RefreshChildren. A new one is made once the
        /// last one ended and the children were marked as not loaded again.
        /// </summary>
        public virtual IETask LoadChildrenTask
        {
            get
            {
                if (!IsDirectory)
                {
                    return null;
                }
                lock (_loadChildrenTaskLock)
                {
                    if (_loadChildrenTask == null || (_loadChildrenTask.HasEnded && ChildrenLoadingStatus == IEFSIChildrenLoadingStatus.NotLoaded))
                    {
                        _loadChildrenTask = new IETask(new Action(LoadChildren), "Loading " + DisplayName);
                    }
                    return _loadChildrenTask;
                }
            }
        }

        /// <summary>
        /// True while a backup item waits for its backup to be ready before it can load.
        /// </summary>
        public bool LoadChildrenTaskIsPendingBackupState
        {
            get
            {
                var backup = BackupRootFSI?.Backup;
                return backup != null && !backup.BackupIsReady && ChildrenLoadingStatus != IEFSIChildrenLoadingStatus.Loaded;
            }
        }

        private void LoadChildren()
        {
            ChildrenLoadingStatus = IEFSIChildrenLoadingStatus.Loading;
            try
            {
                List<FileSystemItem> children = _RefreshChildren();
                _lastRefreshChildrenDate = DateTime.Now;
                if (children != null)
                {
                    Children = new ConcurrentBag<FileSystemItem>(children);
                }
                else
                {
                    OnChildrenChanged();
                }
                ChildrenLoadingStatus = IEFSIChildrenLoadingStatus.Loaded;
            }
            catch
            {
                ChildrenLoadingStatus = IEFSIChildrenLoadingStatus.Error;
                OnPropertyChanged(nameof(LoadErrorDisplayContent));
                throw;
            }
        }

        /// <summary>
        /// Called whenever Children is replaced: the navbar list follows and the views are told.
        /// </summary>
        public virtual void OnChildrenChanged()
        {
            RefreshNavbarChildren();
            OnPropertyChanged(nameof(Children));
            OnPropertyChanged(nameof(NavbarChildren));
            OnActiveFSIChildrenChanged(this);
        }

        public virtual void RemoveChildNode(FileSystemItem thisChild)
        {
            if (Children == null) return;
            // A ConcurrentBag cannot remove a chosen item: it is rebuilt without it.
            Children = new ConcurrentBag<FileSystemItem>(Children.Where(x => x != thisChild));
        }

        public virtual IEnumerable<FileSystemItem> ChildrenDefaultOrdered
        {
            get { return Children?.OrderBy(x => !x.IsDirectory).ThenBy(x => x.DisplayName, StringComparer.CurrentCultureIgnoreCase); }
        }

        public virtual IEnumerable<FileSystemItem> ChildrenToCopy
        {
            get { return Children; }
        }

        public virtual FileSystemItem ChildWithPath(string displayPath)
        {
            return GetChildWithPath(displayPath);
        }

        /// <summary>
        /// The order of item kinds in the navbar (ConcurrentBag keeps no order of its own).
        /// </summary>
        public int FSITypeRank
        {
            get { return (int)FSIType; }
        }

        public virtual FileSystemItem AddNewFolderChild(string folderName, bool focusAndRenameAfterCreation)
        {
            TorriVo.LogViewer.LogEvent(1, "FileSystemItem: base method AddNewFolderChild called, but it does nothing.");
            return null;
        }

        public virtual FileSystemItem CopyFileNodeIntoChildren(FileSystemItem sourceFSI, IETransferActionType transferActionType, CancellationToken cancelToken, FileExistsBehavior fileExistsBehavior = FileExistsBehavior.replace, string targetFilename = null)
        {
            TorriVo.LogViewer.LogEvent(1, "FileSystemItem: base method CopyFileNodeIntoChildren called, but it does nothing.");
            return null;
        }

        /// <summary>
        /// Copies a file item into this folder (folders go through the copy tasks); returns the new child.
        /// </summary>
        public FileSystemItem CopyNodeIntoChildren(FileSystemItem sourceFSI, IETransferActionType transferActionType, CancellationToken cancelToken, FileExistsBehavior fileExistsBehavior = FileExistsBehavior.replace)
        {
            if (sourceFSI.IsDirectory)
            {
                throw new Exception("This should be handled by the copy tasks");
            }
            return CopyFileNodeIntoChildren(sourceFSI, transferActionType, cancelToken, fileExistsBehavior);
        }

        public virtual FileSystemItem MoveWithNewFullPath(string newFullPath)
        {
            TorriVo.LogViewer.LogEvent(1, "FileSystemItem: base method MoveWithNewFullPath called, but it does nothing.");
            return null;
        }

        #endregion

        #region File contents

        public virtual void OpenFileRef(OpenMode openMode = OpenMode.Read)
        {
        }

        public virtual void CloseFileRef()
        {
        }

        public virtual byte[] ReadBytes(long dataOffset, int dataLength, bool autoClose = true)
        {
            return ReadBytes(dataOffset, dataLength);
        }

        public virtual int WriteBytes(long dataOffset, byte[] buffer, bool autoClose = true)
        {
            return WriteBytes(dataOffset, buffer);
        }

        /// <summary>
        /// Copies the file's bytes to a local path, a chunk at a time, through ReadBytes.
        /// </summary>
        public virtual void CopyFileToPath(string path, CancellationToken cancelToken)
        {
            const int chunk = 1 << 20;
            try
            {
                using (FileStream output = File.Create(path))
                {
                    long offset = 0;
                    while (true)
                    {
                        cancelToken.ThrowIfCancellationRequested();
                        byte[] bytes = ReadBytes(offset, chunk, false);
                        if (bytes == null || bytes.Length == 0) break;
                        output.Write(bytes, 0, bytes.Length);
                        offset += bytes.Length;
                        if (bytes.Length < chunk) break;
                    }
                }
            }
            finally
            {
                CloseFileRef();
            }
        }

        /// <summary>
        /// Copies the file to the local cache folder and returns the cached path.
        /// </summary>
        public virtual string _CacheFile()
        {
            if (IsDirectory)
            {
                return null;
            }
            string folder = Path.Combine(Path.GetTempPath(), "iExplorer", GetHashCode().ToString());
            Directory.CreateDirectory(folder);
            string path = Path.Combine(folder, MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(DisplayName));
            CopyFileToPath(path, CancellationToken.None);
            _cachedFilePath = path;
            return path;
        }

        /// <summary>
        /// Caches the file locally once (see _CacheFile); the task's result is the cached path.
        /// A failed or cancelled caching is tried again on the next call.
        /// </summary>
        public Task<string> CacheFile()
        {
            lock (_cacheFileTaskLock)
            {
                if (_cacheFileTask == null || _cacheFileTask.IsFaulted || _cacheFileTask.IsCanceled)
                {
                    _cacheFileTask = Task.Run(() => _CacheFile());
                }
                return _cacheFileTask;
            }
        }

        /// <summary>
        /// The picture cropped to a rectangle (a face in a photo); null when it can't be read.
        /// </summary>
        public ImageSource CreateCroppedThumbnail(System.Drawing.Rectangle cropRect)
        {
            try
            {
                string path = CacheFile().Result;
                if (path == null) return null;
                using (var source = new System.Drawing.Bitmap(path))
                {
                    var rect = System.Drawing.Rectangle.Intersect(cropRect, new System.Drawing.Rectangle(0, 0, source.Width, source.Height));
                    if (rect.Width <= 0 || rect.Height <= 0) return null;
                    using (var cropped = source.Clone(rect, source.PixelFormat))
                    {
                        return MPUtilities.CreateBitmapSourceFromGdiBitmap(cropped);
                    }
                }
            }
            catch (Exception ex)
            {
                TorriVo.LogViewer.LogEvent("CreateCroppedThumbnail failed for " + DisplayName + ": " + ex.Message);
                return null;
            }
        }

        public virtual ByteSize? AggregateFileSize
        {
            get
            {
                if (!IsDirectory)
                {
                    return FileLength.HasValue ? ((long)FileLength.Value).Bytes() : (ByteSize?)null;
                }
                return ((long)(Children ?? new ConcurrentBag<FileSystemItem>()).Aggregate(0UL, (a, c) => a + (ulong)(c.AggregateFileSize?.Bytes ?? 0))).Bytes();
            }
        }

        public virtual bool IsAvailable
        {
            get { return true; }
        }

        public virtual string PathFromDeviceRoot
        {
            // The item's display path below its device ("/Media/DCIM/100APPLE"), as the bookmarks
            // root resolves the saved bookmarks.
            get { return DeviceRootFSI == null ? FullPath : DisplayPath.Substring(DeviceRootFSI.DisplayPath.Length); }
        }

        #endregion

        #region Disk mounting

        /// <summary>
        /// This item's disk mount, if it is mounted or being mounted.
        /// </summary>
        public DiskMount Mount
        {
            get { return _mount; }
            set
            {
                if (_mount == value) return;
                _mount = value;
                OnPropertyChanged();
                OnPropertyChanged(nameof(ToggleMountWillMount));
            }
        }

        /// <summary>
        /// Whether the mount toggle mounts (true) or unmounts (false); null for an item that can't be mounted.
        /// </summary>
        public bool? ToggleMountWillMount
        {
            get { return IsMountable ? Mount?.CanUnmount != true : (bool?)null; }
        }

        public string contextMenuMountingHeader
        {
            get { return Mount?.ContextMenuActionString ?? "Mount"; }
        }

        public Brush PreviewDetail_BtnMountBackgroundColor
        {
            get { return Mount?.Status == DiskMount.MountStatus.Mounted ? Brushes.LightGreen : Brushes.Transparent; }
        }

        /// <summary>
        /// The label of the mounted disk: the item's name.
        /// </summary>
        public string MontedVolumeLabel
        {
            get { return DisplayName; }
        }

        /// <summary>
        /// The Windows attributes the mounted disk shows for the item (directory, read-only, normal).
        /// </summary>
        public uint MountedFileAttributes
        {
            get
            {
                uint attributes = WinStyleFileAttributes;
                if (IsDirectory) attributes |= (uint)FileAttributes.Directory;
                if (IsReadOnly) attributes |= (uint)FileAttributes.ReadOnly;
                return attributes == 0 ? (uint)FileAttributes.Normal : attributes;
            }
        }

        /// <summary>
        /// How automatic mounting remembers the item: the device id and the mounted path, tab-separated.
        /// </summary>
        public string AutoMountSettingsString
        {
            get
            {
                var device = DeviceRootFSI?.Device;
                return device == null ? null : device.deviceUUID + "\t" + MountedDisplayPath;
            }
        }

        #endregion

        #region Preview

        public virtual IEPreviewType PreviewType
        {
            get { return IsDirectory ? IEPreviewType.None : MPUtilities.PreviewTypeWithFileName(DisplayName); }
        }

        public virtual bool NeedsLoadForPreview
        {
            get { return false; }
        }

        public virtual object PreviewIconKind
        {
            get { return null; }
        }

        public virtual object PreviewImage
        {
            get { return SpecialImage ?? DisplayImage; }
        }

        public virtual string PreviewPanelTitle1
        {
            get { return DisplayName; }
        }

        public virtual string PreviewPanelTitle2
        {
            get { return TypeString; }
        }

        public virtual string PreviewDetail_Location
        {
            get { return GetPreviewDetailsBindingItems().FirstOrDefault(x => (x.LeftSide as string) == "Location:")?.RightSide as string; }
        }

        public virtual string PreviewDetail_ServiceString
        {
            get { return null; }
        }

        public virtual bool CenterAreaViewModeAllowsPreview
        {
            get { return true; }
        }

        /// <summary>
        /// The item's own icon (device image, app icon, album cover); null for the generic one.
        /// </summary>
        public virtual System.Drawing.Bitmap SpecialIcon
        {
            get { return null; }
        }

        public virtual BitmapImage FallbackIcon
        {
            get { return IsDirectory ? DefaultFolderImage : DefaultFileImage; }
        }

        #endregion

        #region Navbar and backups

        public virtual bool NavbarExpanderIsVisible
        {
            get { return IsDirectory; }
        }

        public bool IsEditingInNavbar
        {
            get { return _isEditingInNavbar; }
            set
            {
                if (_isEditingInNavbar == value) return;
                _isEditingInNavbar = value;
                OnPropertyChanged();
            }
        }

        public virtual bool HasSpecialNavbarAction
        {
            get { return false; }
        }

        public virtual void PerformSpecialNavbarAction(Controls.Navbar navbar)
        {
        }

        public virtual bool HandlesContextMenu_ToggleBookmark
        {
            // The older items (device paths) tell it as HandlesContextMenu_AddBookmark.
            get { return HandlesContextMenu_AddBookmark; }
        }

        public virtual bool ToggleBookmarkWillAdd
        {
            get { return true; }
        }

        public virtual bool RequiresDecryptedBackup
        {
            get { return false; }
        }

        /// <summary>
        /// The backup item this one belongs to (the nearest backup root above it).
        /// </summary>
        public IEBackupFSI ParentBackupFSI
        {
            get { return BackupRootFSI; }
        }

        /// <summary>
        /// Whether the item's name holds the filter text (case ignored); an empty filter matches all.
        /// </summary>
        public virtual bool MatchesFilterText(string filterText)
        {
            return string.IsNullOrEmpty(filterText) || (DisplayName?.IndexOf(filterText, StringComparison.CurrentCultureIgnoreCase) ?? -1) >= 0;
        }

        /// <summary>
        /// Shows this folder in the main window.
        /// </summary>
        public virtual void ActivateDirectory(bool useNavigationHistory = false)
        {
            LoadChildrenIfNeeded();
            ActiveFSI = this;
        }

        #endregion
    }
}
