// The older generation's name for the base of all items (joined with FileSystemItem).
global using IEFileSystemItem = iExplorer.FileSystemItem;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;

using IDeviceLibrary;
using iExplorer.Actions;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// Base class of every item shown in the file system views
    /// </summary>
    public abstract partial class FileSystemItem : INotifyPropertyChanged
    {
        #region Fields
        /// <summary>
        /// Set once by the constructors. Dummy items stay out of the instance registry, and the
        /// type also decides hidden-name checks, copyability, path forms and which ancestor lookups
        /// stop here.
        /// </summary>
        internal readonly FSItemType FSIType;
        protected string _relativePath;
        /// <summary>
        /// The parent is held through a WeakReference, so a child does not keep its parent alive.
        /// ParentNode reads null both when no parent was set and when the parent has been
        /// collected.
        /// </summary>
        private WeakReference _parentNodeRef;
        /// <summary>
        /// Created only for folders by the first constructor, or on demand by the thread-safe child
        /// methods. A ConcurrentBag keeps no order, so enumeration order is not insertion order.
        /// </summary>
        protected ConcurrentBag<IEFileSystemItem> _children;
        /// <summary>
        /// Mirrors the folders and Dummy items among Children for the navigation tree.
        /// RefreshNavbarChildren keeps it in sync. Files keep it null, which makes that sync a
        /// no-op.
        /// </summary>
        public List<IEFileSystemItem> _navbarChildren;
        protected string _typeStr;
        public string _displayName;
        protected IESpecialIconStatus _specialIconStatus;
        protected IEFileSystemItemFolderOrFile _fileOrFolder;
        protected DateTime? _date_lastModified;
        protected Image _img_icon;
        protected Image _img_bookmarkIconSelect;
        protected Image _img_bookmarkIconUnselect;
        /// <summary>
        /// True when the second constructor is called with isFolderAndIsReal false; such items are
        /// never added to the registry by that constructor.
        /// </summary>
        protected bool _optOutOfHashTable;
        /// <summary>
        /// Gates loading. LoadChildrenIfNeeded and IsExpandedInNavbar start a load only while this
        /// is NotLoaded. GetChildWithPath throws unless it is Loaded, and the child counters return
        /// -1 unless it is Loaded.
        /// </summary>
        public IEFSIChildrenLoadingStatus _childrenAreLoaded;
        /// <summary>
        /// Lazily filled by BackupRootFSI. A null lookup result is not remembered, so items outside
        /// a backup repeat the ancestor walk on every read.
        /// </summary>
        private IEBackupFSI _backupRootFSI;
        protected DateTime? _lastRefreshChildrenDate;
        /// <summary>
        /// A non-null value makes CachedFilePathIsLoaded true. The same value is returned as
        /// SpecialIconPath, which DisplayImage decodes into the thumbnail.
        /// </summary>
        protected string _cachedFilePath;
        private Odyssey.Controls.BreadcrumbItem _breadcrumbItem;
        private bool b_isExpandedInNavbar;
        private bool b_isSelectedInNavbar;
        protected ulong? _num_fileLength;

        /// <summary>
        /// Static registry from hash code to item, filled by both constructors and read by
        /// FSIWithHashCode. Only the first item seen with a given code is stored. The Hashtable
        /// holds strong references, so registered items stay reachable while they are in it. The
        /// initial capacity is 100000 slots.
        /// </summary>
        private static Hashtable _allInstancesHashTable = new Hashtable(100000);
        /// <summary>
        /// Per-extension icon cache filled by getImageSourceWithFileExtension and shared by every
        /// item. Keys are the extension strings exactly as passed, so differently cased extensions
        /// get separate entries.
        /// </summary>
        private static Dictionary<string, ImageSource> _imageSourcesForExtensionIcons = new Dictionary<string, ImageSource>();
        /// <summary>
        /// Built on first read of DefaultFolderImage and then shared by all folder items.
        /// </summary>
        private static BitmapImage _defaultFolderImage = null;
        /// <summary>
        /// Built on first read of DefaultFileImage. It is the fallback for files with no extension,
        /// and for extensions whose icon conversion yields nothing.
        /// </summary>
        private static BitmapImage _defaultFileImage = null;
        #endregion

        #region Events
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the IEFileSystemItem class.
        /// </summary>
        public FileSystemItem(IEFileSystemItem parentFSI, FSItemType fsiType, string relativePath, string displayName, bool isDirectory = true, bool readOnly = false)
        {
            FSIType = fsiType;
            _isReadOnly = readOnly;
            ParentNode = parentFSI;
            // A null or empty relativePath leaves _relativePath untouched, so FullPath then yields
            // null and DisplayName may fall back to nothing.
            if (!string.IsNullOrEmpty(relativePath))
            {
                _relativePath = relativePath;
            }
            // A null displayName is allowed, because the DisplayName getter then falls back to
            // RelativePath.
            _displayName = displayName;
            if (isDirectory)
            {
                _fileOrFolder = IEFileSystemItemFolderOrFile.Folder;
            }
            else
            {
                _fileOrFolder = IEFileSystemItemFolderOrFile.File;
            }
            // Only folders get child collections. They are built through InvokeOnActiveOrNow
            // because WPF views bind to them.
            if (isDirectory)
            {
                IEMainWindow.InvokeOnActiveOrNow(true, new Action(() =>
                {
                    _children = new ConcurrentBag<IEFileSystemItem>();
                    _navbarChildren = new List<IEFileSystemItem>();
                    // No placeholder child: the navbar shows a folder's expander through
                    // NavbarExpanderIsVisible before its children are loaded (LoadChildrenTask).
                }));
            }
            // Dummy items are not registered, so FSIWithHashCode can never return one.
            if (fsiType != FSItemType.Dummy)
            {
                int hashCode = GetHashCode();
                // Hashtable.Add throws on a duplicate key, so this check makes a second item with
                // the same hash code silently stay out of the registry instead of failing
                // construction.
                if (!_allInstancesHashTable.ContainsKey(hashCode))
                {
                    _allInstancesHashTable.Add(hashCode, this);
                }
            }
        }

        /// <summary>
        /// Initializes a new instance of the IEFileSystemItem class.
        /// </summary>
        public FileSystemItem(IEFileSystemItem parentFSI, FSItemType fsiType, bool isFolderAndIsReal)
        {
            FSIType = fsiType;
            ParentNode = parentFSI;
            // Items created with isFolderAndIsReal false are kept out of the registry. This constructor
            // sets no path, name or folder kind (an item is a file until made a folder), and no
            // child collections, so subclasses must fill those in.
            _optOutOfHashTable = !isFolderAndIsReal;
            // The same registry rule as the first constructor, with the extra isFolderAndIsReal
            // condition. Dummy items and items with an already registered hash code are skipped.
            if (isFolderAndIsReal && fsiType != FSItemType.Dummy && !_allInstancesHashTable.ContainsKey(GetHashCode()))
            {
                _allInstancesHashTable.Add(GetHashCode(), this);
            }
        }
        #endregion

        #region Properties
        public virtual bool IsReadOnly => _isReadOnly;

        public virtual bool IsDirectory
        {
            get { return _fileOrFolder == IEFileSystemItemFolderOrFile.Folder; }
        }

        public virtual string RelativePath
        {
            get { return _relativePath; }
            set { _relativePath = value; }
        }

        public virtual IEFileSystemItem ParentNode
        {
            // Returns null when no parent was ever set, when the parent was cleared, or when the
            // weakly held parent has already been garbage collected.
            get
            {
                if (_parentNodeRef == null)
                {
                    return null;
                }
                return _parentNodeRef.Target as IEFileSystemItem;
            }
            // A null value drops the reference entirely. Otherwise the existing WeakReference is
            // reused by retargeting it, and one is created only on the first assignment.
            set
            {
                if (value == null)
                {
                    _parentNodeRef = null;
                    return;
                }
                if (_parentNodeRef == null)
                {
                    _parentNodeRef = new WeakReference(value);
                    return;
                }
                _parentNodeRef.Target = value;
            }
        }

        public virtual ConcurrentBag<IEFileSystemItem> Children
        {
            get { return _children; }
            // Replacing the whole collection goes through OnChildrenChanged, unlike the
            // thread-safe helpers below, which assign _children directly.
            set
            {
                _children = value;
                OnChildrenChanged();
            }
        }

        public virtual List<IEFileSystemItem> NavbarChildren
        {
            get { return _navbarChildren; }
        }

        public virtual string TypeString
        {
            // Folders always report "Folder". Files report their extension upper-cased without
            // leading dots: if the helper returns ".jpg" the result is "JPG". A name without an
            // extension gives null when the helper returns null.
            get
            {
                if (IsDirectory)
                {
                    return "Folder";
                }
                string extension = IDPathInfo.UnixGetPathExtension(DisplayName);
                if (extension == null)
                {
                    return null;
                }
                return extension.ToUpper().TrimStart('.');
            }
        }

        public virtual string DisplayName
        {
            get
            {
                // With no explicit display name, the relative path is shown, e.g. an item created
                // with path "Media" and a null name displays "Media".
                if (_displayName == null)
                {
                    return RelativePath;
                }
                return _displayName;
            }
            set
            {
                // Compared against the getter, so assigning the RelativePath to an item without an
                // explicit name also counts as unchanged.
                if (value == DisplayName)
                {
                    return;
                }
                string cleanName = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(value);
                // A name that the cleaner alters is rejected outright rather than cleaned.
                // RefreshUI makes bound editors show the old name again.
                if (cleanName != value)
                {
                    if (!App.IsSilentMode)
                    {
                        MessageBox.Show(string.Format("The filename '{0}' contains invalid characters.", value), "Rename Failed", MessageBoxButton.OK, MessageBoxImage.Hand);
                    }
                    RefreshUI();
                    return;
                }
                // Renamable items with a non-empty name only queue a rename action here.
                // _displayName itself is not assigned by this setter.
                if (CanBeRenamed && cleanName.Length > 0)
                {
                    IEAction.AddRenameActionWithSourceFSI(this, cleanName);
                    return;
                }
                // Reached for items that cannot be renamed or for an empty name. Nothing is
                // stored, and the notification makes bindings re-read and show the unchanged name.
                NotifyPropertyChanged("DisplayName");
            }
        }

        /// <summary>
        /// Write-only back door that stores the name directly, with no validation, no rename action
        /// and no change notification.
        /// </summary>
        public virtual string SetDisplayNameWithoutIEAction
        {
            set { _displayName = value; }
        }

        /// <summary>
        /// Exposes the item itself as a property value, so a binding can reach the whole object
        /// through a property path.
        /// </summary>
        public IEFileSystemItem This
        {
            get { return this; }
        }

        public virtual IESpecialIconStatus SpecialIconStatus
        {
            get { return _specialIconStatus; }
            set { _specialIconStatus = value; }
        }

        public virtual bool CachedFilePathIsLoaded
        {
            get { return _cachedFilePath != null; }
        }

        public virtual string SpecialIconPath
        {
            get { return CachedFilePath; }
        }

        public virtual ImageSource SpecialImage { get; set; }

        public virtual ImageSource DefaultImage { get; set; }

        public virtual ulong? FileLength
        {
            get { return _num_fileLength; }
            set { _num_fileLength = value; }
        }

        public string FileLengthString
        {
            // Empty string, not null, when the length is unknown, so text bindings show a blank
            // cell.
            get
            {
                ulong? length = FileLength;
                if (length.HasValue)
                {
                    return MPUtilities.getFileLengthString(length.Value);
                }
                return "";
            }
        }

        public virtual DateTime? DateModified
        {
            get { return _date_lastModified; }
            set { _date_lastModified = value; }
        }

        public virtual uint WinStyleFileAttributes
        {
            get { return 0u; }
        }

        public virtual IENavbarIconType NavbarIcon
        {
            get { return IENavbarIconType.Folder; }
        }

        public virtual string FullPath
        {
            // Null when the item has no relative path. Otherwise the parent's full path is
            // prefixed when it exists, and a leading slash is forced. A parent whose FullPath is
            // null leaves the relative path alone, so "Media" becomes "/Media". The parent is
            // dereferenced here, so an item with a RelativePath needs a live ParentNode.
            get
            {
                string path = RelativePath;
                if (path != null)
                {
                    string parentPath = ParentNode.FullPath;
                    if (parentPath != null)
                    {
                        path = MPUtilities.CombineDevicePath(parentPath, path);
                    }
                    if (!path.StartsWith("/"))
                    {
                        path = "/" + path;
                    }
                }
                return path;
            }
        }

        internal virtual string DisplayPath
        {
            // Built from display names, not relative paths. A parentless item gives "/" plus its
            // name, and each level below adds its own name through CombineDevicePath.
            get
            {
                if (ParentNode == null)
                {
                    return "/" + DisplayName;
                }
                return MPUtilities.CombineDevicePath(ParentNode.DisplayPath, DisplayName);
            }
        }

        public virtual string FileType
        {
            get { return null; }
        }

        internal List<IEFileSystemItem> DeepFileItemList
        {
            get { return null; }
        }

        internal bool IsExpandable
        {
            get { return IsDirectory; }
        }

        public virtual bool CanBeRenamed
        {
            get { return false; }
        }

        public virtual bool CanBeRemoved
        {
            // The base logs a level-1 event on every read and refuses removal; subclasses that
            // allow removal override it.
            get
            {
                TorriVo.LogViewer.LogEvent(1, "IEFileSystemItem: base method (" + MethodBase.GetCurrentMethod().ToString() + ") called, but it does nothing.");
                return false;
            }
        }

        internal uint Depth
        {
            // Counts ancestors only: a parentless item has depth 0, and its direct child has depth
            // 1.
            get
            {
                uint depth = 0u;
                for (IEFileSystemItem node = ParentNode; node != null; node = node.ParentNode)
                {
                    depth++;
                }
                return depth;
            }
        }

        public virtual string LocalPath
        {
            get { return null; }
        }

        public virtual IEControlViewType ControlViewType
        {
            get { return IEControlViewType.Explorer; }
        }

        public bool IsDeleteable
        {
            get { return false; }
        }

        public virtual bool ShouldDelete
        {
            get { return false; }
        }

        public bool IsHidden
        {
            // Only local and device path items can be hidden, by the leading-dot rule: ".Trashes"
            // is hidden, and "Trashes" or an empty name is not.
            get
            {
                if (FSIType == FSItemType.LocalPath || FSIType == FSItemType.DevicePath)
                {
                    if (DisplayName != null && DisplayName.Length > 0)
                    {
                        return DisplayName[0] == '.';
                    }
                }
                return false;
            }
        }

        public virtual bool IsMountable
        {
            get { return false; }
        }

        public virtual string MountedRelativePath
        {
            get { return RelativePath; }
        }

        public virtual IEnumerable<IEFileSystemItem> MountedChildren
        {
            // Returns a new list snapshot of Children with every Dummy item dropped, or null when
            // there is no child collection. When no dummies exist, the snapshot is a plain copy.
            get
            {
                if (Children == null)
                {
                    return null;
                }
                List<IEFileSystemItem> dummies = null;
                foreach (IEFileSystemItem child in Children)
                {
                    if (child.FSIType == FSItemType.Dummy)
                    {
                        if (dummies == null)
                        {
                            dummies = new List<IEFileSystemItem>();
                        }
                        dummies.Add(child);
                    }
                }
                if (dummies == null)
                {
                    return Children.ToList();
                }
                List<IEFileSystemItem> result = new List<IEFileSystemItem>(Children);
                foreach (IEFileSystemItem dummy in dummies)
                {
                    // List.Remove drops one matching entry per call. Since each dummy was
                    // collected once per occurrence, every occurrence is removed.
                    if (result.Contains(dummy))
                    {
                        result.Remove(dummy);
                    }
                }
                return result;
            }
        }

        public virtual string MountedDisplayPath
        {
            // Backslash path used for mounting: the Device item is "\", its child is "\" plus its
            // MountedRelativePath, and deeper items append to the parent. For example Device,
            // "Media", "DCIM" gives "\Media\DCIM". Items without a Device ancestor eventually
            // reach a null ParentNode on the way up.
            get
            {
                if (FSIType == FSItemType.Device)
                {
                    return "\\";
                }
                if (ParentNode.FSIType == FSItemType.Device)
                {
                    return "\\" + MountedRelativePath;
                }
                return ParentNode.MountedDisplayPath + "\\" + MountedRelativePath;
            }
        }

        public virtual string DeviceName
        {
            get
            {
                // Walks up to the first Device item (this one included); without one the device
                // name is null.
                IEDeviceRootFSI deviceRoot = GetDeviceRootFSI();
                if (deviceRoot == null)
                {
                    return null;
                }
                return deviceRoot.DisplayName;
            }
        }

        public static IERootFSI Root
        {
            get { return IERootFSI.SharedInstance; }
        }

        public virtual IEBackupFSI BackupRootFSI
        {
            get
            {
                // NearestAncestorOfType also checks this item itself, so a backup root returns
                // itself.
                if (_backupRootFSI == null)
                {
                    _backupRootFSI = (IEBackupFSI)NearestAncestorOfType(FSItemType.DeviceBackupRoot);
                }
                return _backupRootFSI;
            }
        }

        public virtual string FileNameForDragging
        {
            get { return DisplayName; }
        }

        public virtual DateTime? LastRefreshChildrenDate
        {
            get { return _lastRefreshChildrenDate; }
        }

        internal string DOSPath
        {
            get
            {
                // Device paths return a separate string instance with the same text as FullPath; a
                // null FullPath gives null.
                if (FSIType == FSItemType.DevicePath)
                {
                    string fullPath = FullPath;
                    if (fullPath == null)
                    {
                        return null;
                    }
                    return string.Copy(FullPath);
                }
                // A media track takes the DOS path of the item it refers to, or null when it
                // refers to nothing.
                if (FSIType == FSItemType.MediaTrack)
                {
                    IEFSIMediaTrack track = this as IEFSIMediaTrack;
                    if (track.FSIRef != null)
                    {
                        return track.FSIRef.DOSPath;
                    }
                    return null;
                }
                return FullPath;
            }
        }

        public virtual bool CanCopy
        {
            get
            {
                // Every item type is copyable except None and the listed container roots (local
                // root, device, the data-category roots, backup root, bookmarks root).
                return FSIType != FSItemType.None
                    && FSIType != FSItemType.LocalRoot
                    && FSIType != FSItemType.Device
                    && FSIType != FSItemType.AddressBookRoot
                    && FSIType != FSItemType.CalendarRoot
                    && FSIType != FSItemType.CallHistoryRoot
                    && FSIType != FSItemType.NotesRoot
                    && FSIType != FSItemType.SafariRoot
                    && FSIType != FSItemType.SMSRoot
                    && FSIType != FSItemType.VoicemailRoot
                    && FSIType != FSItemType.DeviceBackupRoot
                    && FSIType != FSItemType.BookmarksRoot;
            }
        }

        /// <summary>
        /// Mirrors ShouldDelete, so a move is treated as a copy followed by deleting the source
        /// whenever the source would be deleted.
        /// </summary>
        public bool ShouldMove
        {
            get { return ShouldDelete; }
        }

        public virtual string CachedFilePath
        {
            get { return _cachedFilePath; }
        }

        public virtual bool AcceptsDrop
        {
            get { return false; }
        }

        /// <summary>
        /// By default only folders offer Open. Every other HandlesContextMenu_ flag below is false
        /// in the base, except MountAsDisk, which follows IsMountable.
        /// </summary>
        public virtual bool HandlesContextMenu_Open
        {
            get { return IsDirectory; }
        }

        public virtual bool HandlesContextMenu_OpenWith
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_AddBookmark
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_Copy
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_Paste
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_Duplicate
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_Delete
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_NewFolder
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_AddFiles
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_ExportToDestination
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_ViewInExplorer
        {
            get { return false; }
        }

        public virtual bool HandlesContextMenu_MountAsDisk
        {
            get { return IsMountable; }
        }

        public static BitmapImage DefaultFolderImage
        {
            get
            {
                // Decoded once from the application's resources at 256 by 256 pixels and cached in
                // the static field for every later read.
                if (_defaultFolderImage == null)
                {
                    BitmapImage image = new BitmapImage();
                    image.BeginInit();
                    image.UriSource = new Uri("pack://application:,,,/Folder256.png");
                    image.DecodePixelWidth = 256;
                    image.DecodePixelHeight = 256;
                    image.EndInit();
                    _defaultFolderImage = image;
                }
                return _defaultFolderImage;
            }
        }

        public static BitmapImage DefaultFileImage
        {
            get
            {
                // Same lazy pattern as the folder image, but decoded at 120 by 120 pixels.
                if (_defaultFileImage == null)
                {
                    BitmapImage image = new BitmapImage();
                    image.BeginInit();
                    image.UriSource = new Uri("pack://application:,,,/FileIcon.png");
                    image.DecodePixelWidth = 120;
                    image.DecodePixelHeight = 120;
                    image.EndInit();
                    _defaultFileImage = image;
                }
                return _defaultFileImage;
            }
        }

        public virtual ImageSource DisplayImage
        {
            get
            {
                // The first read of an item whose thumbnail was never requested queues it with the
                // thumbnail cache manager. The current read still falls through to the default
                // icon below.
                if (SpecialIconStatus == IESpecialIconStatus.NotLoaded)
                {
                    IEThumbnailCacheManager.AddFSIToQueue(this);
                }
                ImageSource image = null;
                if (SpecialIconStatus == IESpecialIconStatus.Loaded)
                {
                    try
                    {
                        // The thumbnail file is decoded only once and kept in SpecialImage. OnLoad
                        // reads the whole file during EndInit, so no file handle stays open
                        // afterwards. IgnoreColorProfile skips colour profile handling, and the
                        // decode width is capped at 256 pixels. Path.Combine with one argument
                        // returns that path unchanged.
                        if (SpecialImage == null && SpecialIconPath != null)
                        {
                            Uri iconUri = new Uri(Path.Combine(SpecialIconPath), UriKind.RelativeOrAbsolute);
                            BitmapImage bitmap = new BitmapImage();
                            bitmap.BeginInit();
                            bitmap.CacheOption = BitmapCacheOption.OnLoad;
                            bitmap.UriSource = iconUri;
                            bitmap.CreateOptions |= BitmapCreateOptions.IgnoreColorProfile;
                            bitmap.DecodePixelWidth = 256;
                            bitmap.EndInit();
                            SpecialImage = bitmap;
                            return SpecialImage;
                        }
                        // Loaded but with neither a path nor an image means no thumbnail exists.
                        // The status becomes NotAvailable so later reads go straight to the
                        // default icon.
                        if (SpecialIconPath == null && SpecialImage == null)
                        {
                            SpecialIconStatus = IESpecialIconStatus.NotAvailable;
                        }
                        else
                        {
                            return SpecialImage;
                        }
                    }
                    catch (NotSupportedException)
                    {
                        SpecialIconStatus = IESpecialIconStatus.NotAvailable;
                    }
                    catch (IOException)
                    {
                        SpecialIconStatus = IESpecialIconStatus.NotAvailable;
                    }
                }
                if (!IsDirectory)
                {
                    // The file icon comes from the extension of RelativePath, not of DisplayName,
                    // so a display name with a different extension does not change the icon.
                    string extension = IDPathInfo.UnixGetPathExtension(RelativePath);
                    image = getImageSourceWithFileExtension(extension);
                }
                else
                {
                    image = DefaultFolderImage;
                }
                return image;
            }
            set
            {
                // The assigned value is ignored. Assigning anything only tells bindings to re-run
                // the getter above.
                NotifyPropertyChanged("DisplayImage");
            }
        }

        public Odyssey.Controls.BreadcrumbItem breadcrumbItem
        {
            get { return _breadcrumbItem; }
        }

        public bool IsExpandedInNavbar
        {
            get { return b_isExpandedInNavbar; }
            set
            {
                if (b_isExpandedInNavbar != value)
                {
                    // Expanding a folder whose children were never loaded starts the load before
                    // the flag flips. Collapsing, or expanding an already loaded folder, loads
                    // nothing. Assigning the current value does nothing at all.
                    if (value && _childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded)
                    {
                        LoadChildrenIfNeeded();
                    }
                    b_isExpandedInNavbar = value;
                    NotifyPropertyChanged("IsExpandedInNavbar");
                }
            }
        }

        public virtual bool IsSelectedInNavbar
        {
            get { return b_isSelectedInNavbar; }
            set
            {
                // Unlike IsExpandedInNavbar, this notifies even when the value does not change.
                b_isSelectedInNavbar = value;
                NotifyPropertyChanged("IsSelectedInNavbar");
            }
        }

        public virtual IECenterAreaViewMode CenterAreaViewMode
        {
            get { return IECenterAreaViewMode.Explorer; }
        }

        public virtual ContextMenu ContextMenu
        {
            // All items share the one context menu held by the context menu manager; the
            // HandlesContextMenu_ flags decide what it offers.
            get { return IEContextMenuManager.sharedInstance.ctxMenu; }
        }
        #endregion

        #region Methods
        public virtual void RefreshNavbarChildren()
        {
            IEMainWindow.InvokeOnActiveOrNow(true, new Action(() =>
            {
                // Files have no navbar list, so there is nothing to sync.
                if (_navbarChildren == null)
                {
                    return;
                }
                // Stale entries are collected first and removed afterwards, because changing a
                // list while enumerating it throws.
                List<IEFileSystemItem> removed = new List<IEFileSystemItem>();
                foreach (IEFileSystemItem navbarChild in _navbarChildren)
                {
                    if (!Children.Contains(navbarChild))
                    {
                        removed.Add(navbarChild);
                    }
                }
                foreach (IEFileSystemItem item in removed)
                {
                    _navbarChildren.Remove(item);
                }
                // Newly found folders and Dummy items are appended after the kept ones, so the
                // existing navbar order survives. Plain files never enter the navbar list. Each
                // Contains check is a linear scan, so a sync costs roughly navbar size times child
                // count.
                foreach (IEFileSystemItem child in Children)
                {
                    if (child.IsDirectory || child.FSIType == FSItemType.Dummy)
                    {
                        if (!_navbarChildren.Contains(child))
                        {
                            _navbarChildren.Add(child);
                        }
                    }
                }
            }));
        }

        public virtual void CreateThumbnail()
        {
            // The base only flips the status to Loaded and re-notifies. DisplayImage then decodes
            // the thumbnail from SpecialIconPath, which is CachedFilePath, on the next read.
            string cachedPath = CachedFilePath;
            _specialIconStatus = IESpecialIconStatus.Loaded;
            NotifyPropertyChanged("DisplayImage");
        }

        public string GetDisplayPathToDecendant(IEFileSystemItem decendant)
        {
            // The same item yields "\" rather than an empty string.
            if (decendant == this)
            {
                return "\\";
            }
            IEFileSystemItem node = decendant;
            string path = "";
            // Walks up from the descendant, stopping before this item, and prepends each display
            // name. For this, "A", "b.txt" the result is "\A\b.txt". If the item is not really
            // below this one, the walk runs to the top and the path includes every ancestor's
            // name.
            for (; node != this && node != null; node = node.ParentNode)
            {
                path = "\\" + node.DisplayName + path;
            }
            return path;
        }

        public string GetMountDisplayPathToDecendant(IEFileSystemItem decendant)
        {
            // Same walk as GetDisplayPathToDecendant, but built from MountedRelativePath, so it
            // matches the names used by FindMountableDecendantWithPath.
            if (decendant == this)
            {
                return "\\";
            }
            IEFileSystemItem node = decendant;
            string path = "";
            for (; node != this && node != null; node = node.ParentNode)
            {
                path = "\\" + node.MountedRelativePath + path;
            }
            return path;
        }

        internal static IEFileSystemItem CommonGrandparentOf(List<IEFileSystemItem> itemList)
        {
            // An empty list, or a null first entry, falls back to the shared root.
            if (itemList.Count == 0)
            {
                return Root;
            }
            IEFileSystemItem first = itemList[0];
            if (first == null)
            {
                return Root;
            }
            // Starts from the first item's chain, top-most ancestor first, and cuts it back to the
            // prefix shared with each further item. For ancestries [R, A, B] and [R, A, C] the
            // prefix is [R, A], so A is returned. An item that is itself an ancestor of all the
            // others can be the answer.
            List<IEFileSystemItem> common = new List<IEFileSystemItem>(first.Ancestry);
            for (int index = 1; index < itemList.Count; index++)
            {
                List<IEFileSystemItem> ancestry = itemList[index].Ancestry;
                int depth = 0;
                for (; depth < common.Count && depth < ancestry.Count; depth++)
                {
                    if (common[depth] != ancestry[depth])
                    {
                        break;
                    }
                }
                if (depth < common.Count)
                {
                    common.RemoveRange(depth, common.Count - depth);
                }
                // Once only the top-most ancestor (or nothing) is shared, later items cannot
                // lengthen the prefix, so the scan stops early.
                if (common.Count <= 1)
                {
                    break;
                }
            }
            // An empty prefix means the items have no common top-most ancestor; the root stands in
            // as the answer.
            if (common.Count == 0)
            {
                return Root;
            }
            return common[common.Count - 1];
        }

        public string WindowsStylePathToChild(IEFileSystemItem childItem)
        {
            // Dragging the item itself yields just its own cleaned file name.
            if (childItem == this)
            {
                return MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(FileNameForDragging);
            }
            // The array runs from this item (index 0) down to the child. Index 0 is skipped, so
            // for this, "Photos", "a.jpg" the result is "Photos\a.jpg". Every component goes
            // through the invalid-character cleaner. A chain shorter than two gives an empty
            // string.
            IEFileSystemItem[] ancestry = childItem.AncestryToAncestor(this);
            string path = "";
            if (ancestry.Length >= 2)
            {
                for (int index = 1; index < ancestry.Length; index++)
                {
                    if (index != 1)
                    {
                        path += "\\";
                    }
                    path += MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(ancestry[index].FileNameForDragging);
                }
            }
            return path;
        }

        public IEFileSystemItem[] AncestryToAncestor(IEFileSystemItem ancestor)
        {
            // Built top-down by inserting at the front. If the ancestor is never met, the result
            // is the whole chain from the top-most item down to this one.
            List<IEFileSystemItem> ancestry = new List<IEFileSystemItem>();
            for (IEFileSystemItem node = this; node != null; node = node.ParentNode)
            {
                ancestry.Insert(0, node);
                if (node == ancestor)
                {
                    break;
                }
            }
            return ancestry.ToArray();
        }

        public virtual void RefreshChildren()
        {
            // The newer items load their children through _RefreshChildren in LoadChildrenTask.
            ChildrenLoadingStatus = IEFSIChildrenLoadingStatus.NotLoaded;
            // On the UI thread the task is only started: its navbar refresh waits on that thread,
            // and the views take the children when the load ends.
            if (System.Windows.Application.Current?.Dispatcher.CheckAccess() == true)
                LoadChildrenTask?.Start();
            else
                LoadChildrenTask?.StartAndWait(false);
        }

        public void RecurseRefreshAllChildren(Func<bool> shouldCancel = null)
        {
            // Cancellation is only checked on entry to each folder, so a refresh already running
            // for one folder is not interrupted.
            if (shouldCancel != null && shouldCancel())
            {
                return;
            }
            RefreshChildren();
            // Depth-first: this folder is refreshed before its children are visited, and the
            // foreach reads _children as it stands when RefreshChildren returns.
            foreach (IEFileSystemItem child in _children)
            {
                if (child.IsDirectory)
                {
                    child.RecurseRefreshAllChildren(shouldCancel);
                }
            }
        }

        public virtual void AddChildNode(IEFileSystemItem thisChild)
        {
            // The base only logs a level-1 event; items that accept children override it.
            TorriVo.LogViewer.LogEvent(1, "IEFileSystemItem: base method (" + MethodBase.GetCurrentMethod().ToString() + ") called, but it does nothing.");
        }

        public bool HasChildWithDisplayName(string dispName)
        {
            // Children are loaded first when needed. The comparison is an exact, case-sensitive
            // ordinal match, and a missing child collection gives false.
            LoadChildrenIfNeeded();
            bool found = false;
            if (Children != null)
            {
                foreach (IEFileSystemItem child in Children)
                {
                    if (child.DisplayName == dispName)
                    {
                        found = true;
                        break;
                    }
                }
            }
            return found;
        }

        public IEFileSystemItem GetChildWithPath(string displayPath)
        {
            IEFileSystemItem result = null;
            // Backslashes are turned into slashes and leading slashes dropped, so "\DCIM\100APPLE"
            // becomes ["DCIM", "100APPLE"].
            displayPath = displayPath.Replace("\\", "/").TrimStart('/');
            string[] components = displayPath.Split('/');
            LoadChildrenIfNeeded();
            // Only a fully loaded child list is searched. On the UI thread, RefreshChildren just
            // starts the load, so this can throw there.
            if (_childrenAreLoaded != IEFSIChildrenLoadingStatus.Loaded)
            {
                throw new Exception("Children aren't loaded");
            }
            // Every child is examined, so if several children share a name, the last match in bag
            // order wins. No match leaves null.
            foreach (IEFileSystemItem child in Children)
            {
                if (child.DisplayName == components[0])
                {
                    if (components.Length > 1)
                    {
                        string remainingPath = "";
                        // The remaining components are rebuilt with backslashes, which the
                        // recursive call normalises again. "100APPLE" is passed on as "\100APPLE".
                        for (int index = 1; index < components.Length; index++)
                        {
                            remainingPath += string.Format("\\{0}", components[index]);
                        }
                        result = child.GetChildWithPath(remainingPath);
                    }
                    else
                    {
                        result = child;
                    }
                }
            }
            return result;
        }

        public bool HasAncestor(IEFileSystemItem maybeAncestor)
        {
            // Starts at the parent, so an item is never its own ancestor. ContainsGrandChild, by
            // contrast, counts the item itself.
            for (IEFileSystemItem node = ParentNode; node != null; node = node.ParentNode)
            {
                if (node == maybeAncestor)
                {
                    return true;
                }
            }
            return false;
        }

        public IEFileSystemItem FindMountableDecendantWithPath(string path)
        {
            // A bare separator of either kind means this item itself.
            if (path == "/" || path == "\\")
            {
                return this;
            }
            char[] separators = new char[] { '/', '\\' };
            // Either separator splits, so "/Media\DCIM" gives ["", "Media", "DCIM"].
            List<string> components = new List<string>(path.Split(separators));
            return FindMountableDecendantWithPath(components);
        }

        public IEFileSystemItem FindMountableDecendantWithPath(List<string> components)
        {
            // Mutates the caller's list: one leading and one trailing empty component are dropped.
            // "/Media/DCIM/" ends up as ["Media", "DCIM"], and a path of only separators gives
            // null.
            if (components[0] == "")
            {
                components.RemoveAt(0);
            }
            if (components.Count == 0)
            {
                return null;
            }
            if (components[components.Count - 1] == "")
            {
                components.RemoveAt(components.Count - 1);
            }
            if (components.Count == 0)
            {
                return null;
            }
            string name = components[0];
            LoadChildrenIfNeeded();
            if (MountedChildren != null)
            {
                // Matching uses MountedRelativePath among the dummy-free MountedChildren, and the
                // first match wins. The consumed component is removed before recursing, so the
                // same list object travels down the tree.
                foreach (IEFileSystemItem child in MountedChildren)
                {
                    if (child.MountedRelativePath == name)
                    {
                        if (components.Count == 1)
                        {
                            return child;
                        }
                        components.RemoveAt(0);
                        return child.FindMountableDecendantWithPath(components);
                    }
                }
            }
            return null;
        }

        public IEFileSystemItem FindGrandchildWithPath(string path)
        {
            // Only "/" is treated as this item; unlike the mountable lookup, a backslash is an
            // ordinary character here.
            if (path == "/")
            {
                return this;
            }
            char[] separators = new char[] { '/' };
            List<string> components = new List<string>(path.Split(separators));
            return FindGrandchildWithPath(components);
        }

        public bool ContainsGrandChild(IEFileSystemItem grandChildFSI)
        {
            // True when the given item is this one or lies anywhere below it.
            for (IEFileSystemItem node = grandChildFSI; node != null; node = node.ParentNode)
            {
                if (this == node)
                {
                    return true;
                }
            }
            return false;
        }

        public IEFileSystemItem FindGrandchildWithPath(List<string> components)
        {
            // Same trimming and consuming of the caller's list as the mountable lookup, but
            // matching DisplayName among all Children, including Dummy items. The first match
            // wins.
            if (components[0] == "")
            {
                components.RemoveAt(0);
            }
            if (components.Count == 0)
            {
                return null;
            }
            if (components[components.Count - 1] == "")
            {
                components.RemoveAt(components.Count - 1);
            }
            if (components.Count == 0)
            {
                return null;
            }
            string name = components[0];
            LoadChildrenIfNeeded();
            foreach (IEFileSystemItem child in Children)
            {
                if (child.DisplayName == name)
                {
                    if (components.Count == 1)
                    {
                        return child;
                    }
                    components.RemoveAt(0);
                    return child.FindGrandchildWithPath(components);
                }
            }
            return null;
        }

        public List<IEFileSystemItem> Ancestry
        {
            get
            {
            // Top-most ancestor first and this item last; AncestryToAncestor builds the same chain
            // cut off at a given ancestor.
            List<IEFileSystemItem> ancestry = new List<IEFileSystemItem>();
            for (IEFileSystemItem node = this; node != null; node = node.ParentNode)
            {
                ancestry.Insert(0, node);
            }
            return ancestry;
            }
        }

        internal bool HasAncestorOfType(FSItemType aType)
        {
            return NearestAncestorOfType(aType) != null;
        }

        internal IEFileSystemItem NearestAncestorOfType(FSItemType aType)
        {
            // The search includes this item itself, so an item of the requested type finds itself.
            for (IEFileSystemItem node = this; node != null; node = node.ParentNode)
            {
                if (node.FSIType == aType)
                {
                    return node;
                }
            }
            return null;
        }

        internal void AddCopyableChildrenToList(List<IEFileSystemItem> list)
        {
            // Flattens a subtree into copyable files only. Folders are descended into but never
            // added themselves. The current Children are used without loading any that were never
            // read.
            if (IsDirectory)
            {
                foreach (IEFileSystemItem child in Children)
                {
                    if (child.IsDirectory)
                    {
                        child.AddCopyableChildrenToList(list);
                    }
                    else if (child.CanCopy)
                    {
                        list.Add(child);
                    }
                }
            }
            else if (CanCopy)
            {
                list.Add(this);
            }
        }

        internal string DOSSubpath(IEFileSystemItem baseItem)
        {
            // When the base item's DOS path is a prefix starting at position 0, it is cut off:
            // "/var/mobile/Media" with base "/var/mobile" gives "/Media". Otherwise, or when the
            // base path is empty, the full path is returned.
            string path = DOSPath;
            if (baseItem != null && path != null)
            {
                string basePath = baseItem.DOSPath;
                if (!string.IsNullOrEmpty(basePath))
                {
                    int position = path.IndexOf(basePath);
                    if (position == 0)
                    {
                        path = path.Remove(0, basePath.Length);
                    }
                }
            }
            return path;
        }

        internal FileSystemItem Action_NewFolder()
        {
            LoadChildrenIfNeeded();
            // The first free name is taken: "New Folder", then "New folder (2)", "New folder (3)"
            // and so on. If "New Folder" and "New folder (2)" already exist, the result is "New
            // folder (3)".
            string folderName = "New Folder";
            int number = 2;
            while (HasChildWithDisplayName(folderName))
            {
                folderName = string.Format("New folder ({0})", number++);
            }
            // Made by the newer task, which gives back the new folder's item (null when it failed).
            // A new folder item builds its child lists on the UI thread, so a caller on that thread
            // (the context menu) starts the task without waiting for it and gets null.
            var act = new Tasks.IEActionNewFolder(folderName, this, CancellationToken.None);
            if (Application.Current?.Dispatcher.CheckAccess() == true)
            {
                act.Start();
                return null;
            }
            act.StartAndWait(true);
            return act.Result;
        }

        public virtual void CancelOperation()
        {
            // The base only prints to the console; cancellable items override it.
            Console.WriteLine("Cancel not implemented for {0}", ToString());
        }

        internal static IEFileSystemItem GetFileSystemItemWithDisplayPath(List<string> pathComps, IEFileSystemItem withinNode)
        {
            // Consumes the caller's list one component per level, matching display names exactly.
            // Children are not loaded here, so only children already present are found. Null is
            // returned when a level has no match.
            string name = pathComps[0];
            foreach (IEFileSystemItem child in withinNode.Children)
            {
                if (child.DisplayName.Equals(name))
                {
                    if (pathComps.Count == 1)
                    {
                        return child;
                    }
                    pathComps.RemoveAt(0);
                    return GetFileSystemItemWithDisplayPath(pathComps, child);
                }
            }
            return null;
        }

        public IEFileSystemItem ChildWithDisplayName(string dispName)
        {
            // Files have no children, so they always give null. The navbar list is searched first,
            // because it holds folders and Dummy items. The full child bag is searched second, and
            // the first match in either wins.
            if (IsDirectory)
            {
                LoadChildrenIfNeeded();
                if (NavbarChildren != null)
                {
                    lock (NavbarChildren)
                    {
                        foreach (IEFileSystemItem navbarChild in NavbarChildren)
                        {
                            if (navbarChild.DisplayName == dispName)
                            {
                                return navbarChild;
                            }
                        }
                    }
                }
                if (Children != null)
                {
                    lock (_children)
                    {
                        foreach (IEFileSystemItem child in Children)
                        {
                            if (child.DisplayName == dispName)
                            {
                                return child;
                            }
                        }
                    }
                }
            }
            return null;
        }

        internal static IEFileSystemItem GetFileSystemItemWithDisplayPath(string displayPath)
        {
            // Components 0 and 1 are skipped: the empty text before the leading slash, and the
            // name standing for the root itself. "/Root/A/B" therefore looks up "A" and then "B"
            // under the shared root. A path with fewer than three components returns the root, and
            // any missing step returns null.
            string[] components = displayPath.Split('/');
            IEFileSystemItem node = IERootFSI.SharedInstance;
            for (int index = 2; index < components.Length; index++)
            {
                node = node.ChildWithDisplayName(components[index]);
                if (node == null)
                {
                    break;
                }
            }
            return node;
        }

        internal static List<IEFileSystemItem> GetFileSystemItemsWithDisplayPaths(List<string> displayPaths)
        {
            // A null list gives an empty result. Unresolved paths are dropped, so the result can
            // be shorter than the input and positions do not line up.
            List<IEFileSystemItem> items = new List<IEFileSystemItem>(displayPaths != null ? displayPaths.Count : 0);
            if (displayPaths != null)
            {
                foreach (string displayPath in displayPaths)
                {
                    IEFileSystemItem item = GetFileSystemItemWithDisplayPath(displayPath);
                    if (item != null)
                    {
                        items.Add(item);
                    }
                }
            }
            return items;
        }

        internal List<IEFileSystemItem> GetAllChildrenAndSubchildren()
        {
            // This item comes first, followed by a pre-order walk of the whole subtree. Each
            // folder's children are loaded on the way when they were never loaded.
            List<IEFileSystemItem> all = new List<IEFileSystemItem>();
            all.Add(this);
            AddAllChildrenAndSubchildrenToList(all);
            return all;
        }

        private void AddAllChildrenAndSubchildrenToList(List<IEFileSystemItem> all)
        {
            LoadChildrenIfNeeded();
            if (Children != null)
            {
                foreach (IEFileSystemItem child in Children)
                {
                    all.Add(child);
                    if (child.IsDirectory)
                    {
                        child.AddAllChildrenAndSubchildrenToList(all);
                    }
                }
            }
        }

        public static IEFileSystemItem FSIWithHashCode(int hashCode)
        {
            // Looks up the registry filled by the constructors; unregistered codes give null.
            if (_allInstancesHashTable.ContainsKey(hashCode))
            {
                return (IEFileSystemItem)_allInstancesHashTable[hashCode];
            }
            return null;
        }

        public static IEFileSystemItem FSIWithHashCode(string hashCode)
        {
            // int.Parse throws FormatException for non-numeric text and OverflowException for
            // values outside the int range.
            return FSIWithHashCode(int.Parse(hashCode));
        }

        public static List<IEFileSystemItem> GetFSIWithHashStrings(string[] hashStrings)
        {
            // Unknown codes add null entries, so each result position matches its input string.
            List<IEFileSystemItem> items = new List<IEFileSystemItem>();
            foreach (string hashString in hashStrings)
            {
                items.Add(FSIWithHashCode(hashString));
            }
            return items;
        }

        public virtual IETransferActionType GetTransferActionTypeWithFSI(IEFileSystemItem fsi, bool wantsCopy)
        {
            return IETransferActionType.Nothing;
        }

        public FileSystemItem CopyNodeIntoChildren(IEFileSystemItem sourceFSI, IETransferActionType transferActionType, bool incrementIfNeeded = false)
        {
            // Only files are copied here; folders throw, and their transfers are expected to go
            // through the action queue.
            if (sourceFSI.IsDirectory)
            {
                throw new Exception("This should be handled by iEActions");
            }
            // incrementIfNeeded picks between renaming with an increment and replacing an existing
            // file of the same name.
            return CopyFileNodeIntoChildren(sourceFSI, transferActionType, CancellationToken.None, incrementIfNeeded ? FileExistsBehavior.increment : FileExistsBehavior.replace);
        }

        public virtual void WriteStream(Stream stream)
        {
            // A folder writes its hash code as UTF-8 decimal text, which FSIWithHashCode(string)
            // can turn back into the item. The stream is closed afterwards. Files write nothing in
            // the base and leave the stream open.
            if (IsDirectory)
            {
                UTF8Encoding encoding = new UTF8Encoding();
                byte[] bytes = encoding.GetBytes(GetHashCode().ToString());
                stream.Write(bytes, 0, bytes.Length);
                stream.Close();
            }
        }

        public virtual ReadableIStream OpenIStreamForRead()
        {
            return null;
        }

        protected internal void RefreshUI()
        {
            // Asks every main window to refresh whatever it shows for this item.
            IEMainWindow.UpdateFSIForAll(this);
        }

        public void Action_Open()
        {
            // Opening means making this item the active window's current directory; without an
            // active window nothing happens.
            if (IEMainWindow.ActiveWindow != null)
            {
                IEMainWindow.ActiveWindow.SelectedFSIDirectory = this;
            }
        }

        public void Action_OpenWith()
        {
        }

        public void Action_AddBookmark()
        {
            // Bookmarking is only allowed where HandlesContextMenu_AddBookmark is true. Local
            // paths are bookmarked by FullPath, and any other type is passed on as a device path
            // item.
            if (HandlesContextMenu_AddBookmark)
            {
                if (FSIType != FSItemType.LocalPath)
                {
                    IEBookmarks.AddDeviceBookmark(this as IEDevicePathFSI);
                    return;
                }
                IEBookmarks.AddLocalBookmark(FullPath);
            }
        }

        public void Action_Paste()
        {
        }

        public void Action_Delete()
        {
        }

        public void Action_AddFiles()
        {
        }

        public virtual void Action_ExportToDestination(string targetPath)
        {
            // The target folder is wrapped in a new parentless local item, and the copy is queued
            // as an action rather than performed here.
            IELocalFSI target = new IELocalFSI(null, targetPath, true, false);
            IEAction.AddCopyActionWithSourceFSI(this, target);
        }

        public virtual void Action_ViewInExplorer()
        {
            if (HandlesContextMenu_ViewInExplorer)
            {
                // Any failure to reveal the local path is swallowed, so the menu command just does
                // nothing.
                try
                {
                    MPUtilities.RevealInExplorer(LocalPath);
                }
                catch (Exception)
                {
                }
            }
        }

        public void Action_MountAsDisk()
        {
            // Acts only when the item is neither mounted nor waiting on a mount, so repeated
            // clicks do not stack requests.
            if (!IEMountDevice.IsFSIMounted(this) && !IEMountDevice.IsFSIWaitingOnMount(this))
            {
                // Backup items skip the auto-mount question. For the rest, Cancel aborts the whole
                // mount, while Yes or No records the auto-mount choice before mounting.
                if (FSIType != FSItemType.DeviceBackupRoot && FSIType != FSItemType.DeviceBackupExplorer && FSIType != FSItemType.DeviceBackupPath)
                {
                    string message = "Would you like to mount this folder automatically whenever iExplorer is running and the device is connected?";
                    string caption = "Automatically Mount";
                    System.Windows.Forms.DialogResult answer = System.Windows.Forms.MessageBox.Show(message, caption, System.Windows.Forms.MessageBoxButtons.YesNoCancel);
                    if (answer == System.Windows.Forms.DialogResult.Cancel)
                    {
                        return;
                    }
                    IEMountDevice.SetAlwaysMount(this, answer == System.Windows.Forms.DialogResult.Yes);
                }
                IEMountDevice.MountFSI(this);
            }
        }

        public void Action_UnmountAsDisk()
        {
            // Unmounts only a mounted item with no pending mount. If auto-mount was set, the user
            // is told and the flag is cleared so the item is not mounted again automatically.
            if (IEMountDevice.IsFSIMounted(this) && !IEMountDevice.IsFSIWaitingOnMount(this))
            {
                IEMountDevice.UnmountFSI(this);
                if (IEMountDevice.GetAlwaysMount(this))
                {
                    string message = "This folder will no longer be automatically mounted.";
                    string caption = "Automatically Mount";
                    System.Windows.Forms.MessageBox.Show(message, caption, System.Windows.Forms.MessageBoxButtons.OK);
                    IEMountDevice.SetAlwaysMount(this, false);
                }
            }
        }

        public virtual void RenameWithRelativePath(string newName)
        {
            // A null or empty name is ignored. Only RelativePath changes; the display name and
            // bindings are not notified.
            if (!string.IsNullOrEmpty(newName))
            {
                RelativePath = newName;
            }
        }

        internal string Kind()
        {
            // Folders give "Directory". Files give the text after the last dot, upper-cased, so
            // "song.mp3" gives "MP3". A name without a dot gives the whole name, "README" giving
            // "README", because LastIndexOf returns -1 and Substring(0) keeps everything.
            if (IsDirectory)
            {
                return "Directory";
            }
            string kind = DisplayName;
            int dotIndex = kind.LastIndexOf('.');
            kind = kind.Substring(dotIndex + 1);
            kind = kind.ToUpper();
            return kind;
        }

        /// <summary>
        /// Subclasses that mark a top-most level return true; DefaultTopMostNode stops at the
        /// nearest such item.
        /// </summary>
        public virtual bool IsTopMostType => false;

        public IEFileSystemItem DefaultTopMostNode
        {
            get
            {
            // Returns this item if it is top-most, else the nearest top-most ancestor. With no
            // top-most item anywhere in the chain, the shared root is returned.
            IEFileSystemItem node = this;
            if (node.IsTopMostType)
            {
                return node;
            }
            while (node.ParentNode != null)
            {
                if (node.ParentNode.IsTopMostType)
                {
                    return node.ParentNode;
                }
                node = node.ParentNode;
            }
            return Root;
            }
        }

        internal int NumberOfChildFilesRecursive()
        {
            int count = 0;
            // Unlike the two counters below, this one loads children when they were never loaded.
            // It counts files in the whole subtree and never counts folders.
            if (_childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded)
            {
                RefreshChildren();
            }
            foreach (IEFileSystemItem child in Children)
            {
                if (child.IsDirectory)
                {
                    count += child.NumberOfChildFilesRecursive();
                }
                else
                {
                    count++;
                }
            }
            return count;
        }

        internal int NumberOfChildDirectories()
        {
            // Returns -1 while children are not fully loaded, so callers can tell "unknown" from
            // zero; the preview only shows positive counts.
            if (_childrenAreLoaded == IEFSIChildrenLoadingStatus.Loaded)
            {
                int count = 0;
                foreach (IEFileSystemItem child in Children)
                {
                    if (child.IsDirectory)
                    {
                        count++;
                    }
                }
                return count;
            }
            return -1;
        }

        internal int NumberOfChildFiles()
        {
            // Same -1 convention as NumberOfChildDirectories, counting plain files one level deep.
            if (_childrenAreLoaded == IEFSIChildrenLoadingStatus.Loaded)
            {
                int count = 0;
                foreach (IEFileSystemItem child in Children)
                {
                    if (!child.IsDirectory)
                    {
                        count++;
                    }
                }
                return count;
            }
            return -1;
        }

        internal bool Exists()
        {
            // The base always reports that the item exists.
            return true;
        }

        private static ImageSource getImageSourceWithFileExtension(string extension)
        {
            // A null or empty extension skips the shell lookup and uses the shared default file
            // icon.
            if (extension == null || extension.Length == 0)
            {
                return DefaultFileImage;
            }
            if (!_imageSourcesForExtensionIcons.ContainsKey(extension))
            {
                // GetTempFileName creates an empty temporary file, and ChangeExtension gives a
                // second name carrying the wanted extension. That second file is created so
                // ExtractAssociatedIcon can return the icon Windows associates with the extension.
                // Each extension does this only once, and later calls read the cache.
                string tempFile = Path.ChangeExtension(Path.GetTempFileName(), extension);
                File.Create(tempFile);
                using (System.Drawing.Icon icon = System.Drawing.Icon.ExtractAssociatedIcon(tempFile))
                {
                    BitmapSource source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
                    if (source == null)
                    {
                        // A failed icon conversion caches the default file image, so the extension
                        // is not retried.
                        source = DefaultFileImage;
                    }
                    _imageSourcesForExtensionIcons.Add(extension, source);
                }
            }
            return _imageSourcesForExtensionIcons[extension];
        }

        public void NotifyPropertyChanged(string name)
        {
            try
            {
                // The event is raised through the main window's dispatcher helper, so bindings are
                // notified on the thread that InvokeOnActiveOrNow chooses.
                IEMainWindow.InvokeOnActiveOrNow(false, new Action(() =>
                {
                    if (PropertyChanged != null)
                    {
                        PropertyChanged(this, new PropertyChangedEventArgs(name));
                    }
                }));
            }
            catch (Exception ex)
            {
                // Any exception from raising the event is printed to the console and not rethrown,
                // so a failing handler cannot break the setter that notified.
                Console.WriteLine("Err updating property: " + ex.ToString());
            }
        }

        internal void ClearDisplayImage()
        {
            // Only _img_icon is cleared; SpecialImage and the thumbnail status are left as they
            // are.
            _img_icon = null;
        }

        public virtual void LoadChildrenIfNeeded()
        {
            // Loads only while nothing was loaded yet, and never for files, so repeated calls are
            // cheap once a load has started.
            if (_childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded && _fileOrFolder != IEFileSystemItemFolderOrFile.File)
            {
                RefreshChildren();
            }
        }

        public IEDeviceRootFSI GetDeviceRootFSI()
        {
            // Walks up from this item itself to the first Device item. A chain without one gives
            // null, and so does a Device item that is not an IEDeviceRootFSI.
            IEFileSystemItem node = this;
            while (node.FSIType != FSItemType.Device)
            {
                node = node.ParentNode;
                if (node == null)
                {
                    return null;
                }
            }
            return node as IEDeviceRootFSI;
        }

        public virtual byte[] ReadBytes(long dataOffset, int dataLength)
        {
            // The base has no content to read and returns null; content-bearing items override it.
            return null;
        }

        public virtual int WriteBytes(long dataOffset, byte[] buffer)
        {
            // The base writes nothing and reports 0 bytes written.
            return 0;
        }

        public virtual List<IEPreviewDetailsBindingItem> GetPreviewDetailsBindingItems()
        {
            List<IEPreviewDetailsBindingItem> items = new List<IEPreviewDetailsBindingItem>();
            if (IsDirectory)
            {
                // Counts of -1 (not loaded) and 0 both fail the checks below, so those rows only
                // appear for a loaded folder with children.
                int directoryCount = NumberOfChildDirectories();
                int fileCount = NumberOfChildFiles();
                if (directoryCount > 0)
                {
                    items.Add(new IEPreviewDetailsBindingItem("Child Directories:", directoryCount.ToString()));
                }
                if (fileCount > 0)
                {
                    items.Add(new IEPreviewDetailsBindingItem("Child Files:", fileCount.ToString()));
                }
            }
            // Size appears only for a known, non-zero length; the Type row is always added, even
            // when TypeString is null.
            if (FileLength.HasValue && FileLength.Value > 0ul)
            {
                items.Add(new IEPreviewDetailsBindingItem("Size:", MPUtilities.getFileLengthString(FileLength.Value)));
            }
            if (DateModified.HasValue)
            {
                items.Add(new IEPreviewDetailsBindingItem("Last Modified:", DateModified.ToString()));
            }
            items.Add(new IEPreviewDetailsBindingItem("Type:", TypeString));
            try
            {
                string location = FullPath;
                if (location != null)
                {
                    // The location is the directory part of the full path: the Unix helper handles
                    // device paths, and Path.GetDirectoryName handles Windows paths. When the
                    // style cannot be told, the full path itself is kept.
                    bool? isUnixPath = MPUtilities.IsUnixStylePath(location);
                    if (isUnixPath.HasValue)
                    {
                        if (isUnixPath.Value)
                        {
                            location = MPUtilities.GetUnixDirectoryName(location);
                        }
                        else
                        {
                            location = Path.GetDirectoryName(FullPath);
                        }
                    }
                }
                // When no directory can be derived, the parent's display name is used instead.
                if (string.IsNullOrEmpty(location) && ParentNode != null)
                {
                    location = ParentNode.DisplayName;
                }
                // The row is left out when the location is the literal name checked on this line.
                if (location != "iExplorer")
                {
                    items.Add(new IEPreviewDetailsBindingItem("Location:", location));
                }
            }
            catch (ArgumentException ex)
            {
                // Path.GetDirectoryName throws ArgumentException for paths it rejects. The error
                // is logged, and rows already added are still returned.
                TorriVo.LogViewer.LogEvent("Error getting directory name for " + FullPath);
                TorriVo.LogViewer.LogEvent("Exception details: " + ex.ToString());
            }
            return items;
        }

        public void SetChildrenAsEmpty_ThreadSafe()
        {
            IEMainWindow.InvokeOnActiveOrNow(true, new Action(() =>
            {
                // Unlike ClearChildren_ThreadSafe, this also creates missing collections and
                // clears the navbar list. Afterwards the folder has no children and no
                // placeholder.
                // A ConcurrentBag cannot be cleared here, so an empty one takes its place.
                _children = new ConcurrentBag<IEFileSystemItem>();
                if (_navbarChildren == null)
                {
                    _navbarChildren = new List<IEFileSystemItem>();
                }
                else
                {
                    _navbarChildren.Clear();
                }
                RefreshNavbarChildren();
            }));
        }

        public void ClearChildren_ThreadSafe()
        {
            IEMainWindow.InvokeOnActiveOrNow(true, new Action(() =>
            {
                // A missing collection stays missing, so files keep no children. Folders get an
                // empty bag, and the navbar sync that follows then drops every navbar entry.
                if (_children != null)
                {
                    _children = new ConcurrentBag<IEFileSystemItem>();
                }
                RefreshNavbarChildren();
            }));
        }

        public void AddChildNode_ThreadSafe(IEFileSystemItem fsi)
        {
            IEMainWindow.InvokeOnActiveOrNow(true, new Action(() =>
            {
                // A missing bag is created, so this also works on items whose constructor built no
                // collections. ConcurrentBag does not reject duplicates, so adding the same item
                // twice lists it twice.
                if (_children == null)
                {
                    _children = new ConcurrentBag<IEFileSystemItem>();
                }
                try
                {
                    _children.Add(fsi);
                    // The navbar sync then picks up the new child if it is a folder or a Dummy
                    // item.
                    RefreshNavbarChildren();
                }
                catch (NullReferenceException ex)
                {
                    // A NullReferenceException is logged with its details and rethrown as a plain
                    // Exception with a fixed message.
                    TorriVo.LogViewer.LogEvent("AddChildNode exception details: " + ex.ToString());
                    throw new Exception("AddChildNode_ThreadSafe NullReferenceException");
                }
            }));
        }

        public void RemoveChildNode_ThreadSafe(IEFileSystemItem fsi)
        {
            IEMainWindow.InvokeOnActiveOrNow(true, new Action(() =>
            {
                // A ConcurrentBag cannot remove a chosen item: it is rebuilt without it.
                _children = new ConcurrentBag<IEFileSystemItem>(_children.Where(x => x != fsi));
                RefreshNavbarChildren();
            }));
        }
        #endregion
    }
}
