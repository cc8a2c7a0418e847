/*
 * Presents a read-only book entry that is built from an info dictionary and forwards almost all of
 * its behaviour to a device-path item under a given folder. The constructor finds that item by the
 * dictionary's "Path" value and builds a display name from the artist, name and extension. Reads,
 * cache lookups, icons, children, type data and some context-menu flags come from the item found.
 * Writing, renaming, removal, pasting, dropping and mounting are switched off here. Only
 * ReadBytes, the cache members and HasFSI check for a missing target, so the other forwarding
 * members need it to have been found.
 */
using iExplorer.File_System_Item.DragAndDrop;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Media;

using static iExplorer.IEDevicePathFSI;

namespace iExplorer
{
    // a book, which wraps a path
    public class IEBookFSI : FileSystemItem
    {
        /// <summary>
        /// Set only in the constructor. It supplies content, metadata and children, and ReadBytes,
        /// the cache members and HasFSI treat it as possibly null.
        /// </summary>
        private IEDevicePathFSI _targetFSI;

        #region constructors

        public IEBookFSI(IEBooksAccessFSI parentFSI, IEDevicePathFSI folder, Dictionary<string, string> infoDict)
            : base(parentFSI, FSItemType.Book, true)
        {
            // A missing key yields null here instead of the KeyNotFoundException the indexer alone
            // would throw.
            var name = infoDict.ContainsKey("Name") ? infoDict["Name"] : null;
            var path = infoDict.ContainsKey("Path") ? infoDict["Path"] : null;
            var artist = infoDict.ContainsKey("Artist") ? infoDict["Artist"] : null;

            // Without a "Name" entry the path stands in, so the display name never rests on the
            // artist alone.
            if (name == null)
                name = path;

            // The cast throws InvalidCastException if the child found is some other kind of
            // FileSystemItem.
            _targetFSI = (IEDevicePathFSI)folder.ChildWithPath(path);

            // GetExtension keeps the leading dot and returns an empty string when there is no
            // extension. Example: artist "A", name "B", path "books/b.epub" gives "A - B.epub".
            var extension = Path.GetExtension(path);

            // metadata for our display name
            string displayName = null;

            if (artist != null)
                displayName = $"{artist} - {name}";
            else
                displayName = name;

            if (extension != null)
                displayName += extension;

            // The relative path is set to the built display name, not to the device path of the
            // target.
            _displayName = displayName;
            RelativePath = displayName;
        }

        #endregion

        #region read/write streams

        /// <summary>
        /// With no target this returns null instead of a buffer.
        /// </summary>
        public override byte[] ReadBytes(long dataOffset, int dataLength, bool autoclose = true)
        {
            if (_targetFSI == null)
                return null;

            return _targetFSI.ReadBytes(dataOffset, dataLength, autoclose);
        }

        /// <summary>
        /// Writes are ignored and report zero bytes written, which matches IsReadOnly.
        /// </summary>
        public override int WriteBytes(long dataOffset, byte[] buffer, bool autoclose = true)
        {
            return 0;
        }

        #endregion

        #region regular modifiers

        public override DateTime? DateModified
        {
            get => _targetFSI.DateModified;
        }

        public override ulong? FileLength
        {
            get => _targetFSI.FileLength;
        }

        /// <summary>
        /// A book always opens in the Explorer view, whatever the target would choose.
        /// </summary>
        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get => IECenterAreaViewMode.Explorer;
        }

        #endregion

        #region caching

        /// <summary>
        /// The null-conditional call returns null when there is no target instead of throwing.
        /// </summary>
        public override string _CacheFile()
        {
            return _targetFSI?._CacheFile();
        }

        public override string CachedFilePath
        {
            get
            {
                if (_targetFSI == null)
                    return null;

                return _targetFSI.CachedFilePath;
            }
        }

        public override bool CachedFilePathIsLoaded
        {
            // Reports false when there is no target, so nothing expects a loaded cache file.
            get => _targetFSI != null && _targetFSI.CachedFilePathIsLoaded;
        }

        #endregion

        #region basic modifiers to indicate what we handle/don't handle

        /// <summary>
        /// The item is read-only, yet copy and export stay available below so that the content can
        /// still be taken off the device.
        /// </summary>
        public override bool IsReadOnly
        {
            get => true;
        }

        public override bool HandlesContextMenu_Copy
        {
            get => true;
        }

        public override bool HandlesContextMenu_ExportToDestination
        {
            get => true;
        }

        #endregion

        #region display methods

        public override ImageSource DisplayImage
        {
            get => _targetFSI.DisplayImage;
        }

        #endregion

        #region children operations

        public override bool IsDirectory
        {
            get => _targetFSI.IsDirectory;
        }

        /// <summary>
        /// Children and navbar children come from the target, so a book backed by a folder can be
        /// browsed like that folder.
        /// </summary>
        public override ConcurrentBag<FileSystemItem> Children
        {
            get => _targetFSI.Children;
        }

        public override List<FileSystemItem> NavbarChildren
        {
            get => _targetFSI.NavbarChildren;
        }

        #endregion

        #region parsing and icon loading

        public override string TypeString
        {
            get => _targetFSI.TypeString;
        }

        public override void CreateThumbnail()
        {
            _targetFSI.CreateThumbnail();
        }

        public override string SpecialIconPath
        {
            get => _targetFSI.SpecialIconPath;
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get => _targetFSI.SpecialIconStatus;
        }

        public override ImageSource SpecialImage
        {
            get => _targetFSI.SpecialImage;
        }

        public override ImageSource DefaultImage
        {
            get => _targetFSI.DefaultImage;
        }

        #endregion

        #region display extensions
        public override uint WinStyleFileAttributes
        {
            get => _targetFSI.WinStyleFileAttributes;
        }

        public override NavbarIconType NavbarIcon
        {
            get => _targetFSI.NavbarIcon;
        }

        public override string FileType
        {
            get => _targetFSI.FileType;
        }

        #endregion

        #region modification operations

        /// <summary>
        /// A book cannot be removed, renamed or marked for deletion from this view.
        /// </summary>
        public override bool CanBeRemoved
        {
            get => false;
        }

        public override bool CanBeRenamed
        {
            get => false;
        }

        public override bool ShouldDelete
        {
            get => false;
        }

        #endregion

        #region actionable elements

        public override bool IsMountable
        {
            get => false;
        }

        /// <summary>
        /// Both the mounted display path and the drag file name use the built display name, so
        /// exported or dragged copies carry the artist and title.
        /// </summary>
        public override string MountedDisplayPath
        {
            get => DisplayName;
        }

        public override IEnumerable<FileSystemItem> MountedChildren
        {
            get => _targetFSI.MountedChildren;
        }

        #endregion

        #region drag and drop functions

        public override string FileNameForDragging
        {
            get => DisplayName;
        }

        #endregion

        public override DateTime? LastRefreshChildrenDate
        {
            get => _targetFSI.LastRefreshChildrenDate;
        }

        public override IETransferActionType GetTransferActionTypeWithFSI(FileSystemItem fsi, bool wantsCopy)
        {
            return _targetFSI.GetTransferActionTypeWithFSI(fsi, wantsCopy);
        }

        /// <summary>
        /// For a directory target this writes the UTF-8 text of this object's hash code and closes
        /// the stream. For a file target it writes nothing and leaves the stream open.
        /// </summary>
        public override void WriteStream(System.IO.Stream stream)
        {
            // directory
            if (_targetFSI.IsDirectory)
            {
                var codingUTF8 = new System.Text.UTF8Encoding();
                byte[] bytes = codingUTF8.GetBytes(GetHashCode().ToString());
                stream.Write(bytes, 0, bytes.Length);
                stream.Close();
            }

        }
        /// <summary>
        /// Only file targets get a readable IStream that pulls bytes from the target. Directory
        /// targets get null.
        /// </summary>
        public override ReadableIStream OpenIStreamForRead()
        {
            // directory
            if (!_targetFSI.IsDirectory)
                return new DevicePathIStream(_targetFSI);

            return null;
        }


        #region drag and drop operations

        // drag and drop
        public override bool AcceptsDrop
        {
            // Nothing can be dropped onto a book.
            get => false;
        }

        #endregion

        #region default context menu handling

        public override bool HandlesContextMenu_Open
        {
            get => _targetFSI.HandlesContextMenu_Open;
        }

        public override bool HandlesContextMenu_OpenWith
        {
            get => _targetFSI.HandlesContextMenu_OpenWith;
        }

        public override bool HandlesContextMenu_ToggleBookmark
        {
            get => _targetFSI.HandlesContextMenu_ToggleBookmark;
        }

        /// <summary>
        /// Paste, duplicate, delete, new folder, add files and mount stay disabled even when the
        /// target would allow them.
        /// </summary>
        public override bool HandlesContextMenu_Paste
        {
            get => false;
        }

        public override bool HandlesContextMenu_Duplicate
        {
            get => false;
        }

        public override bool HandlesContextMenu_Delete
        {
            get => false;
        }

        public override bool HandlesContextMenu_NewFolder
        {
            get => false;
        }

        public override bool HandlesContextMenu_AddFiles
        {
            get => false;
        }

        public override bool HandlesContextMenu_ViewInExplorer
        {
            get => _targetFSI.HandlesContextMenu_ViewInExplorer;
        }

        public override bool HandlesContextMenu_MountAsDisk
        {
            get => false;
        }

        #endregion

        public override bool IsTopMostType
        {
            get => false;
        }

        /// <summary>
        /// Check this before using the members that read the target without a null guard.
        /// </summary>
        public bool HasFSI
        {
            get => _targetFSI != null;
        }
    }
}
