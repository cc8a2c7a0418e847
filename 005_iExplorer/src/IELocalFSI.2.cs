/*
 * Represents a file or folder on the local disk as a navigation-tree node. The constructor builds
 * the full path either from a root path or from the parent's path plus a name, reads the file
 * attributes to decide file or folder, and gives each folder a placeholder child. RefreshChildren
 * reconciles the child list with a fresh directory listing by name, dropping nodes that are no
 * longer listed and adding new ones. Copy, move, folder creation and delete change the disk first,
 * then update the child list or refresh the affected parents. Byte reads go straight to the file,
 * while WriteBytes writes nothing.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Threading;
using TorriVo;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Utilities;


namespace iExplorer
{
    /// <summary>
    /// Files on the local machine;
    /// take note that the pathName can specify a subdirectory in an IELocalFSI - for subdirectories, set isRoot to false
    /// </summary>
    internal class IELocalFSI : IEFileSystemItem
    {
        /// <summary>
        /// For a root, pathName is a full path. Its relative path is the whole path when it is a
        /// drive root (Path.GetPathRoot("C:\\") is "C:\\"), and otherwise its last segment
        /// ("C:\\Users\\x" gives "x"). For a non-root, pathName is a name joined to the parent's
        /// FullLocalPath, so the parent must be an IELocalFSI. addToHash is passed straight to the
        /// base constructor.
        /// </summary>
        public IELocalFSI(IEFileSystemItem parent, String pathName, Boolean isRoot, bool addToHash=true)
            : base(parent, FSItemType.LocalPath, addToHash)
        {
            if (isRoot)
            {
                _fullLocalPath = pathName;
                if (Path.GetPathRoot(pathName) == pathName)
                {
                    _relativePath = pathName;
                }
                else
                {
                    _relativePath = Path.GetFileName(pathName);
                }
            }
            else
            {
                _fullLocalPath = Path.Combine(((IELocalFSI)parent).FullLocalPath, pathName);
                _relativePath = pathName;
            }

            FileSystemInfo info;
            // This tests pathName, not the full path. Only a drive-root pathName uses the
            // directory's Name as its display name; every other case shows the relative path.
            if (Path.GetPathRoot(pathName) == pathName)
            {
                info = new DirectoryInfo(pathName);
                _displayName = info.Name;
            }
            else
            {
                _displayName = _relativePath;
            }

            try
            {
                // If the attributes can't be read, the error is logged and _fileAttributes keeps
                // its default value of zero. Zero has no Directory flag, so the node is then
                // treated as a file.
                _fileAttributes = System.IO.File.GetAttributes(_fullLocalPath);
            }
            catch (Exception e)
            {
                LogViewer.LogEvent(LogEntryType.Abnormal, String.Format("IELocalFSI() - caught exception: {0}", e.ToString()));
            }

            if ((_fileAttributes & FileAttributes.Directory) == System.IO.FileAttributes.Directory)
            {
                _fileOrFolder = IEFileSystemItemFolderOrFile.Folder;

                // Only folders get child lists. Both the full child list and the navbar list start
                // with a single IEFSIDummy entry.
                IEMainWindow.InvokeOnActiveOrNow(true, () =>
                {
                    _children = new System.Collections.ObjectModel.ObservableCollection<IEFileSystemItem>();
                    _navbarChildren = new System.Collections.ObjectModel.ObservableCollection<IEFileSystemItem>();
                    IEFSIDummy fsiDummy = new IEFSIDummy(this);
                    _navbarChildren.Add(fsiDummy);
                    _children.Add(fsiDummy);
                });

            }
            else
            {
                _fileOrFolder = IEFileSystemItemFolderOrFile.File;
            }
        }

        #region Overridden methods

        /// <summary>
        /// Local items need no caching, so the path itself serves as the cached path when a file
        /// exists there. FileInfo.Exists is false for directories, so folders return null.
        /// </summary>
        public override string CachedFilePath
        {
            get
            {
                FileInfo info = new FileInfo(_fullLocalPath);
                if (info.Exists)
                    return _fullLocalPath;
                return null;
            }
        }

        public override bool CachedFilePathIsLoaded
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Status switches to Loading during the reconcile and to Loaded afterwards. Files skip the
        /// listing but still end up marked Loaded.
        /// </summary>
        public override void RefreshChildren()
        {
            _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;
            if (_fileOrFolder == IEFileSystemItemFolderOrFile.Folder)
            {
                IEMainWindow.InvokeOnActiveOrNow(true, () =>
                {
                    if (_children == null)
                        _children = new ObservableCollection<IEFileSystemItem>();

                    lock (_children)
                    {
                        List<String> children = new List<string>();
                        // A folder that can't be read yields an empty listing and sets
                        // CannotAccess. The empty listing then removes every existing child below.
                        try
                        {
                            children.AddRange(Directory.GetDirectories(_fullLocalPath));
                            children.AddRange(Directory.GetFiles(_fullLocalPath));
                        }
                        catch
                        {
                            children.Clear();
                            _cannotAccess = true;
                        }

                        // Full paths are cut down to names so they can be compared with child
                        // display names; for example, "C:\\a\\b.txt" becomes "b.txt".
                        children = children.ConvertAll(c => Path.GetFileName(c));

                        // Stale children are collected first and missing names second. Removals
                        // and additions then run in separate loops, because changing _children
                        // inside the foreach over it would throw.
                        List<String> missingChildren = new List<string>();
                        List<IEFileSystemItem> unnecessaryChildren = new List<IEFileSystemItem>();
                        List<String> currentChildren = new List<string>();
                        foreach (IEFileSystemItem localChild in _children)
                        {
                            // The listing is reduced to file names, and children are compared by
                            // DisplayName. Entries found missing are added using their file
                            // name only.
                            if (!children.Contains(localChild.DisplayName))
                            {
                                unnecessaryChildren.Add(localChild);
                            }
                            currentChildren.Add(localChild.DisplayName);
                        }
                        foreach (String pair in children)
                        {
                            if (!currentChildren.Contains(pair))
                            {
                                missingChildren.Add(pair);
                            }
                        }

                        foreach (IEFileSystemItem child in unnecessaryChildren)
                        {
                            _children.Remove(child);
                        }

                        foreach (String pair in missingChildren)
                        {
                            String displayName = Path.GetFileName(pair);
                            // New children follow this node's hash-table choice and are added to
                            // the table unless this node opted out.
                            IELocalFSI childFSI = new IELocalFSI(this, displayName, false, !_optOutOfHashTable);
                            _children.Add(childFSI);
                        }

                    }
                });
                // The navbar list is refreshed from the reconciled children after the lock is
                // released.
                RefreshNavbarChildren();

            }
            _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
            // Records when this reconcile finished.
            _lastRefreshChildrenDate = DateTime.Now;
           
        }

        internal override String FullPath
        {
            get
            {
                return FullLocalPath;
            }
        }

        /// <summary>
        /// Reads LastWriteTime on every call and caches it. If reading throws, the value cached
        /// earlier is returned instead.
        /// </summary>
        public override DateTime? DateModified
        {
            get
            {
                try
                {
                    FileInfo info = new FileInfo(FullPath);
                    _date_lastModified = info.LastWriteTime;
                }
                catch
                {
                }
                return _date_lastModified;
            }
        }

        /// <summary>
        /// Only folders fall through to the base behaviour. For a file, nothing is written to the
        /// stream.
        /// </summary>
        public override void WriteStream(System.IO.Stream stream)
        {
            if (IsDirectory)
            {
                base.WriteStream(stream);
            }
            else
            {
                // do nothing, this is a local IEFileSystemItem
            }
        }

        /// <summary>
        /// Folders have no stream, so they return null. Files are read through LocalPathIStream.
        /// </summary>
        public override ReadableIStream OpenIStreamForRead()
        {
            if (IsDirectory)
            {
                return null;
            }
            return new LocalPathIStream(this);
        }

        public override UInt64? FileLength
        {
            get
            {
                // A file's length is read once and cached; if the file doesn't exist yet, the
                // value stays null and is checked again on the next call. A folder's length is the
                // sum of its children's lengths, so children of 10 and 20 bytes give 30. A folder
                // reports null until its children are loaded, and also if any child reports null.
                if (!IsDirectory)
                {
                    if (!_num_fileLength.HasValue)
                    {
                        FileInfo info = new FileInfo(FullPath);
                        if (info.Exists)
                        {
                            _num_fileLength =(ulong) info.Length;
                        }
                    }
                    return _num_fileLength;
                }
                else
                {
                    if (_childrenAreLoaded != IEFSIChildrenLoadingStatus.Loaded)
                    {
                        return null;
                    }

                    UInt64 returnLength = 0;
                    foreach (IEFileSystemItem child in Children)
                    {
                        UInt64? fLength = child.FileLength;
                        if (fLength == null)
                            return null;
                        returnLength += (UInt64)fLength;
                    }
                    return returnLength;

                }
            }
        }

        /// <summary>
        /// Recomputed on every call as the raw attribute flags of the path.
        /// </summary>
        public override UInt32 WinStyleFileAttributes
        {
            get
            {
                FileInfo infoStats = new FileInfo(FullPath);
                return (uint)infoStats.Attributes;
            }
        }

        internal override bool AcceptsDrop
        {
            get
            {
                return IsDirectory;
            }
        }

        /// <summary>
        /// When a copy is requested, it is allowed whenever the dragged item can be copied.
        /// Otherwise only a copyable local item gets an action: Move if it says it should be moved,
        /// else MakeAlias. Every other case gives Nothing.
        /// </summary>
        internal override IETransferActionType GetTransferActionTypeWithFSI(IEFileSystemItem fsi, Boolean wantsCopy)
        {
            if (wantsCopy)
            {
                if (fsi.CanCopy)
                {
                    return IETransferActionType.Copy;
                }
                return IETransferActionType.Nothing;
            }
            // dragging with command
            if (fsi.FSIType == FSItemType.LocalPath && fsi.CanCopy)
            {
                if (fsi.ShouldMove)
                {
                    return IETransferActionType.Move;
                }
                return IETransferActionType.MakeAlias;
            }
            return IETransferActionType.Nothing;
        }

        public override Boolean ShouldDelete
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Only photo sources carry timestamps here. DateAdded becomes the copy's creation time and
        /// DateModified its last-write time, both treated as UTC. Failures are logged and not
        /// raised, so a copy that already succeeded is kept.
        /// </summary>
        private void ApplyDeviceTimestamp(IEFileSystemItem sourceFSI, string targetPath)
        {
            try
            {
                if (sourceFSI.FSIType == FSItemType.Photo)
                {
                    var fsiPhoto = (IEFSIPhoto) sourceFSI;
                    if (fsiPhoto.DateAdded.HasValue)
                    {
                        System.IO.File.SetCreationTimeUtc(targetPath, fsiPhoto.DateAdded.Value);
                    }
                    if (fsiPhoto.DateModified.HasValue)
                    {
                        System.IO.File.SetLastWriteTimeUtc(targetPath, fsiPhoto.DateModified.Value);
                    }
                }
            }
            catch (Exception e)
            {
                LogViewer.LogEvent("A problem occurred setting timestamps for " + targetPath);
                LogViewer.LogEvent(e.ToString());
            }
        }

        /// <summary>
        /// The source is first turned into a local file through CachedFilePath. The target name has
        /// invalid characters removed and is then limited by restrictFileNameTo150Chars before
        /// being joined to this folder's path.
        /// </summary>
        public override IEFileSystemItem CopyFileNodeIntoChildren(IEFileSystemItem sourceFSI, IETransferActionType transferActionType, Boolean incrementIfNeeded = false)
        {
            IEFileSystemItem newFSI = null;
            String srcPath = "";
            String targetPath = "";
            try
            {
                srcPath = sourceFSI.CachedFilePath;
                String filteredFilename = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(sourceFSI.FileNameForDragging);
                targetPath = Path.Combine(FullPath, MPUtilities.restrictFileNameTo150Chars(filteredFilename));
            }
            catch (ArgumentException)
            {
                LogViewer.LogEvent(LogEntryType.Normal, "Possible invalid path chars in " + FullPath + " or " + sourceFSI.FileNameForDragging);
            }
            catch (NullReferenceException nex)
            {
                if (String.IsNullOrEmpty(srcPath)) LogViewer.LogEvent("IELocalFSI CopyFileNodeIntoChildren srcPath was empty");
                if (String.IsNullOrEmpty(targetPath)) LogViewer.LogEvent("IELocalFSI CopyFileNodeIntoChildren targetPath was empty");
                LogViewer.LogEvent(nex.ToString());
            }

            // A null CachedFilePath means no local copy of the source exists, so nothing is copied
            // and null is returned.
            if (srcPath != null)
            {
                try
                {
                    if (System.IO.File.Exists(targetPath))
                    {
                        // An existing target is overwritten unless incrementIfNeeded asks for a
                        // fresh name from IncrementFilePathIfNeeded.
                        if (incrementIfNeeded)
                        {
                            targetPath = targetPath.IncrementFilePathIfNeeded();
                        }
                    }

                    System.IO.File.Copy(srcPath, targetPath, true);

                    ApplyDeviceTimestamp(sourceFSI, targetPath);

                    // A replaced file's old node leaves, so the file is listed once.
                    IEFileSystemItem replacedChild = System.Linq.Enumerable.FirstOrDefault(Children, x => x.FullPath == targetPath);
                    if (replacedChild != null) RemoveChildNode_ThreadSafe(replacedChild);
                    // The node is built from the final target name, which may differ from the
                    // requested name after incrementing.
                    IEFileSystemItem newLocalChild = new IELocalFSI(this, System.IO.Path.GetFileName(targetPath), false, true);
                    AddChildNode_ThreadSafe(newLocalChild);
                    newFSI = newLocalChild;
                }
                catch (PathTooLongException)
                {
                    // A path that is too long gets its own message, and any other failure gets a
                    // generic one. Both cases return null without touching the child list.
                    MessageBox.Show(string.Format("Unable to copy '{0}' to the specified folder.\n\nThe file name(s) would be too long for the destination folder. You can shorten the file name and try again, or try a location that has a shorter path.", sourceFSI.FileNameForDragging, FullPath), "Error - Path Too Long", MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;
                }
                catch
                {
                    MessageBox.Show(String.Format("Unable to copy '{0}' to the following location: {1}", sourceFSI.FileNameForDragging, FullPath), "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;
                }
            }
            else
            {
                LogViewer.LogEvent("Error copying to localFSI.  Unable to create local cached version of file: " + sourceFSI.FullPath);
                return null;
            }

            return newFSI;
        }

        /// <summary>
        /// Forward slashes are converted to backslashes before the move. Afterwards the new parent
        /// is looked up from the topmost node by directory path, both parents are refreshed, and
        /// the old parent is selected in the navbar. The moved node is then found under its new
        /// parent. Any exception, including a parent that isn't found, is written to the console
        /// and the method returns null.
        /// </summary>
        public override IEFileSystemItem MoveWithNewFullPath(String newFullPath)
        {
            IEFileSystemItem oldParentIEFSI = this.ParentNode;
            newFullPath = newFullPath.Replace("/", "\\");

            IEFileSystemItem returnFSI = null;
            try
            {
                
                if (IsDirectory)
                {
                    Directory.Move(FullPath, newFullPath);
                }
                else
                {
                    System.IO.File.Move(FullPath, newFullPath);
                }

                // find common/highest root
                IEFileSystemItem newParentIEFSI = DefaultTopMostNode().GetChildWithPath(Path.GetDirectoryName(newFullPath));
                newParentIEFSI.RefreshChildren();
                oldParentIEFSI.RefreshChildren();
                newParentIEFSI.RefreshUI();
                oldParentIEFSI.IsSelectedInNavbar = true;

                returnFSI = newParentIEFSI.GetChildWithPath(Path.GetFileName(newFullPath));
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }

            return returnFSI;

        }

        #endregion

        #region Variables
        /// <summary>
        /// RefreshChildren sets this when a folder listing fails, and nothing in this class clears
        /// it again.
        /// </summary>
        private Boolean _cannotAccess = false;
        private string _fullLocalPath;
        private System.IO.FileAttributes _fileAttributes;
        #endregion


        #region Getters and Setters

        public string FullLocalPath
        {
            get { return _fullLocalPath; }
        }

        public Boolean CannotAccess
        {
            get { return _cannotAccess; }
        }

        #endregion

        #region ContextMenu Actions
        /// <summary>
        /// The name has invalid characters removed and colons turned into spaces, so "a:b" becomes
        /// "a b". The new node is added to Children through the application dispatcher. An
        /// ArgumentException is logged and rethrown as a generic exception, losing its original
        /// type.
        /// </summary>
        public override IEFileSystemItem AddNewFolderChild(string folderName, bool focusAndRenameAfterCreation)
        {
            try
            {
                String fullPath = FullPath;
                folderName = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(folderName);
                // replace any : with spaces since : is not allowed in OS X
                folderName = folderName.Replace(':', ' ');

                String folderPath = Path.Combine(fullPath, folderName);
                DirectoryInfo info = Directory.CreateDirectory(folderPath);
                IELocalFSI newDir = null;
                if (info.Exists)
                {
                    newDir = new IELocalFSI(this, folderName, false, true);
                    System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new Action(() =>
                    {
                        Children.Add(newDir);
                    }));
                }
                return newDir;
            }
            catch (ArgumentException ex)
            {
                LogViewer.LogEvent("Failed to create directory " + folderName + "in " + FullPath);
                LogViewer.LogEvent("Create directory exception: " + ex.ToString());
                throw new Exception("Failed to create directory");
            }
        }

        public override Boolean IsReadOnly()
        {
            return false;
        }

        public override void RemoveChildNode(IEFileSystemItem thisChild)
        {
            // The child must be an IELocalFSI. It is deleted on disk, recursively for folders, and
            // the list is then rebuilt from a fresh listing rather than by removing the node
            // directly, so a failed delete leaves the node in place. Permission errors always show
            // a message, while other errors show one only outside silent mode.
            IELocalFSI localChild = (IELocalFSI)thisChild;
            try
            {
                if (localChild.IsDirectory)
                {
                    Directory.Delete(localChild.FullPath, true);
                }
                else
                {
                    System.IO.File.Delete(localChild.FullPath);
                }
            }
            catch (UnauthorizedAccessException)
            {
                MessageBox.Show(String.Format("Unable to delete '{0}' due to permissions.", localChild.DisplayName), "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
            catch
            {
                if (!App.IsSilentMode)
                    MessageBox.Show(String.Format("Unable to delete '{0}.'", localChild.DisplayName), "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
            }

            RefreshChildren();
        }

        #endregion

        #region ContextMenu Hander overrides

        public override bool CanBeRenamed
        {
            get { return true; }
        }

        public override Boolean HandlesContextMenu_Open
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Open With applies only to files; Add Bookmark and New Folder apply only to folders. The
        /// other context-menu actions here are offered for every local item.
        /// </summary>
        public override Boolean HandlesContextMenu_OpenWith
        {
            get
            {
                return (!IsDirectory);
            }
        }

        public override Boolean HandlesContextMenu_AddBookmark
        {
            get
            {
                return (IsDirectory);
            }
        }

        public override Boolean HandlesContextMenu_Copy
        {
            get
            {
                return true;
            }
        }

        public override Boolean HandlesContextMenu_Paste
        {
            get
            {
                return true;
            }
        }

        public override Boolean HandlesContextMenu_Duplicate
        {
            get
            {
                return true;
            }
        }

        public override Boolean HandlesContextMenu_Delete
        {
            get
            {
                return true;
            }
        }

        public override Boolean HandlesContextMenu_NewFolder
        {
            get
            {
                return (_fileOrFolder == IEFileSystemItemFolderOrFile.Folder);
            }
        }

        public override Boolean HandlesContextMenu_AddFiles
        {
            get
            {
                return true;
            }
        }

        public override Boolean HandlesContextMenu_ExportToDestination
        {
            get
            {
                return true;
            }
        }

        public override Boolean HandlesContextMenu_ViewInExplorer
        {
            get
            {
                return true;
            }
        }

        #endregion

        #region Bytes

        /// <summary>
        /// The file is opened with FileShare.ReadWrite so it can still be read while another
        /// program holds it open for writing. Reading stops at the end of the file, so offset 90
        /// with length 20 on a 100-byte file gives 10 bytes. Folders and read errors return null.
        /// </summary>
        public override byte[] ReadBytes(Int64 offset, int length)
        {
            if (!this.IsDirectory)
            {
                try
                {
                    System.IO.FileStream input = new FileStream(this.FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    BinaryReader reader = new BinaryReader(input);
                    reader.BaseStream.Seek(offset, SeekOrigin.Begin);
                    byte[] buffer = reader.ReadBytes(length);
                    reader.Close();
                    input.Close();
                    return buffer;
                }
                catch (Exception ex)
                {
                    System.Console.WriteLine(ex.ToString());
                }
            }
            return null;
        }


        /// <summary>
        /// Nothing is written to the file, and 0 is always returned.
        /// </summary>
        public override int WriteBytes(Int64 dataOffset, byte[] buffer)
        {
            return 0;
        }     
   
        #endregion
    }
}
