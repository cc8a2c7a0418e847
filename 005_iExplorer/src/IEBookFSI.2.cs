/*
 * Represents one book from a catalogue as a read-only item that shows the matching device file
 * under a friendlier name. The constructor reads the catalogue entry, looks up the device item by
 * its path in the given folder and builds the display name. Nearly every other member either
 * forwards to that device item or returns a fixed value that rules out editing, renaming,
 * deleting, pasting and dropping. For dragging, OpenIStreamForRead streams a file straight from
 * the device, while a folder-type book gets no stream and its placeholder contents come from
 * WriteStream.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;
using System.Windows.Media;
using System.IO;
using Selmelin.MPStatusManager;
using IDeviceLibrary;
using System.Collections.ObjectModel;
using iExplorer.File_System_Item.DragAndDrop;

namespace iExplorer
{
    class IEBookFSI : IEFileSystemItem
    {
        /// <summary>
        /// Set from the catalogue's "Path" entry; stays null when the folder has no child with that
        /// path. Only ReadBytes, CachedFilePath, CachedFilePathIsLoaded and the date, size, image
        /// and type members check for null, so every other forwarding member throws in that case.
        /// </summary>
        private IEDevicePathFSI _targetFSI;

        public IEBookFSI(IEBooksAccessFSI parentFSI, 
                         IEDevicePathFSI folder, Dictionary<string, string> infoDict) :
            base(parentFSI, FSItemType.Book, true)
        {
            // Each of the three keys is optional; a missing one leaves its variable null.
            string name = null;
            if (infoDict.ContainsKey("Name"))
            {
                name = infoDict["Name"];
            }
            string path = null;
            if (infoDict.ContainsKey("Path"))
            {
                path = infoDict["Path"];
            }
            string artist = null;
            if (infoDict.ContainsKey("Artist"))
            {
                artist = infoDict["Artist"];
            }

            //if the name isn't there, use the path
            if (name == null)
            {
                name = path;
            }

            // A null result from the lookup or the cast leaves _targetFSI null; the field note
            // lists which members tolerate that.
            _targetFSI = folder.GetChildWithPath(path) as IEDevicePathFSI;
            string extension =
                IDPathInfo.UnixGetPathExtension(path);

            string displayName = null;
            // With an artist the label is "Artist - Name"; otherwise it is the name alone.
            if (artist != null)
            {
                displayName = string.Format("{0} - {1}", artist, name);
            }
            else
            {
                displayName = name;
            }

            if (extension != null)
            {
                // This appends the device file's extension unless the name already ends with it.
                // For example "Twain - Tom Sawyer" with extension "epub" becomes
                // "Twain - Tom Sawyer.epub".
                string suffix = "." + extension.TrimStart('.');
                // TrimStart accepts the extension with or without its dot, and the comparison
                // ignores case, so "Book.EPUB" is left as is.
                if (displayName != null && !displayName.EndsWith(suffix, StringComparison.OrdinalIgnoreCase))
                {
                    displayName += suffix;
                }
            }

            // The same label serves as the relative path, so the item's path segment is the
            // friendly name rather than the device file name.
            _displayName = displayName;
            _relativePath = displayName;
        }

        /// <summary>
        /// Reads go straight to the device item; without one the result is null rather than an
        /// empty array.
        /// </summary>
        public override byte[] ReadBytes(long dataOffset, int dataLength)
        {
            if (_targetFSI != null)
            {
                return _targetFSI.ReadBytes(dataOffset, dataLength);
            }
            return null;
        }

        /// <summary>
        /// Books are read-only: writes report zero bytes and never reach the device.
        /// </summary>
        public override int WriteBytes(long dataOffset, byte[] buffer)
        {
            return 0;
        }

        public override DateTime? DateModified
        {
            get { return _targetFSI != null ? _targetFSI.DateModified : null; }
        }

        public override ulong? FileLength
        {
            get { return _targetFSI != null ? _targetFSI.FileLength : null; }
        }

        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get { return IECenterAreaViewMode.Explorer; }
        }

        public override string CachedFilePath
        {
            get
            {
                if (_targetFSI != null)
                {
                    return _targetFSI.CachedFilePath;
                }

                return null;
            }
        }

        /// <summary>
        /// Reports not loaded when there is no device item.
        /// </summary>
        public override bool CachedFilePathIsLoaded
        {
            get
            {
                if (_targetFSI == null) return false;
                return _targetFSI.CachedFilePathIsLoaded;
            }
        }

        public override bool IsReadOnly()
        {
            return true;
        }

        public override bool HandlesContextMenu_Copy
        {
            get { return true; }
        }

        public override bool HandlesContextMenu_ExportToDestination
        {
            get { return true; }
        }

        public override ImageSource DisplayImage
        {
            get { return _targetFSI != null ? _targetFSI.DisplayImage : null; }
            // Assignments are ignored; the image always comes from the device item.
            set { ; }
        }

        public override List<IEPreviewDetailsBindingItem> GetPreviewDetailsBindingItems()
        {
            return _targetFSI.GetPreviewDetailsBindingItems();
        }

        /// <summary>
        /// Decides how DragManager treats this book: true gives a folder entry plus a placeholder
        /// file, false gives a streamed file.
        /// </summary>
        internal override bool IsDirectory
        {
            get { return _targetFSI.IsDirectory; }
        }

        public override ObservableCollection<IEFileSystemItem> Children
        {
            get { return _targetFSI.Children; }
        }

        public override void RefreshNavbarChildren()
        {
            _targetFSI.RefreshNavbarChildren();
        }

        public override ObservableCollection<IEFileSystemItem> NavbarChildren
        {
            get { return _targetFSI.NavbarChildren; }
        }

        public override string TypeString
        {
            get { return _targetFSI != null ? _targetFSI.TypeString : null; }
        }

        public override void CreateThumbnail()
        {
            _targetFSI.CreateThumbnail();
        }


        public override string SpecialIconPath
        {
            get { return _targetFSI.SpecialIconPath; }
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get { return _targetFSI.SpecialIconStatus; }
            set { _targetFSI.SpecialIconStatus = value; }
        }

        public override ImageSource SpecialImage
        {
            get { return _targetFSI.SpecialImage; }
            set { _targetFSI.SpecialImage = value; }
        }

        public override ImageSource DefaultImage
        {
            get { return _targetFSI.DefaultImage; }
            set { _targetFSI.DefaultImage = value; }
        }

        public override uint WinStyleFileAttributes
        {
            get { return _targetFSI.WinStyleFileAttributes; }
        }


        internal override IENavbarIconType NavbarIcon
        {
            get { return _targetFSI.NavbarIcon; }
        }

        public override string FileType
        {
            get { return _targetFSI.FileType; }
        }

        internal override bool CanBeRemoved
        {
            get { return false; }
        }

        public override bool CanBeRenamed
        {
            get { return false; }
        }


        public override bool ShouldDelete
        {
            get { return false; }
        }

        public override bool IsMountable
        {
            get { return false; }
        }

        /// <summary>
        /// The mounted path uses the display label rather than the device path.
        /// </summary>
        public override string MountedDisplayPath
        {
            get { return DisplayName; }
        }

        public override List<IEFileSystemItem> MountedChildren
        {
            get { return _targetFSI.MountedChildren; }
        }


        /// <summary>
        /// Files dragged out carry the display label instead of the device file's own name.
        /// </summary>
        public override string FileNameForDragging
        {
            get { return DisplayName; }
        }

        public override DateTime? LastRefreshChildrenDate
        {
            get { return _targetFSI.LastRefreshChildrenDate; }
        }



        public override void CancelOperation()
        {
            _targetFSI.CancelOperation();
        }

        internal override IETransferActionType GetTransferActionTypeWithFSI(IEFileSystemItem fsi, bool wantsCopy)
        {
            return _targetFSI.GetTransferActionTypeWithFSI(fsi, wantsCopy);
        }

        /// <summary>
        /// Nothing can be copied into a book, so no new node is returned.
        /// </summary>
        public override IEFileSystemItem CopyFileNodeIntoChildren(IEFileSystemItem sourceFSI, IETransferActionType transferActionType, bool incrementIfNeeded = false)
        {
            return null;
        }

        /// <summary>
        /// For a folder-type book, writes this item's hash code as UTF-8 text and closes the
        /// stream; DragManager uses this as the placeholder file inside the dragged folder. A
        /// file-type book writes nothing here, because OpenIStreamForRead serves it.
        /// </summary>
        public override void WriteStream(Stream stream)
        {
            if (_targetFSI.IsDirectory)
            {
                UTF8Encoding encoding = new UTF8Encoding();
                Byte[] info = encoding.GetBytes(GetHashCode().ToString());
                stream.Write(info, 0, info.Length);
                stream.Close();
                return;
            }
        }

        /// <summary>
        /// Returns a device-backed stream for files, so DragManager can track progress and cancel
        /// the copy; folders return null.
        /// </summary>
        public override ReadableIStream OpenIStreamForRead()
        {
            if (_targetFSI.IsDirectory)
            {
                return null;
            }
            else
            {
                return new DevicePathIStream(_targetFSI);
            }
        }

        /// <summary>
        /// Refuses drops, matching the disabled paste, new-folder and add-files menu entries below.
        /// </summary>
        internal override bool AcceptsDrop
        {
            get { return false; }
        }


        public override bool HandlesContextMenu_Open
        {
            get { return _targetFSI.HandlesContextMenu_Open; }
        }

        public override bool HandlesContextMenu_OpenWith
        {
            get { return _targetFSI.HandlesContextMenu_OpenWith; }
        }

        public override bool HandlesContextMenu_AddBookmark
        {
            get { return _targetFSI.HandlesContextMenu_AddBookmark; }
        }

        public override bool HandlesContextMenu_Paste
        {
            get { return false; }
        }

        public override bool HandlesContextMenu_Duplicate
        {
            get { return false; }
        }

        public override bool HandlesContextMenu_Delete
        {
            get { return false; }
        }

        public override bool HandlesContextMenu_NewFolder
        {
            get { return false; }
        }

        public override bool HandlesContextMenu_AddFiles
        {
            get { return false; }
        }

        public override bool HandlesContextMenu_ViewInExplorer
        {
            get { return _targetFSI.HandlesContextMenu_ViewInExplorer; }
        }

        public override bool HandlesContextMenu_MountAsDisk
        {
            get { return false; }
        }

        internal override bool IsTopMostType()
        {
            return false;
        }

        public override void LoadChildrenIfNeeded()
        {
            _targetFSI.LoadChildrenIfNeeded();
        }

        public override System.Windows.Controls.ContextMenu ContextMenu
        {
            get { return _targetFSI.ContextMenu; }
        }
    }
}
