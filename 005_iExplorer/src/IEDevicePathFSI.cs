/*
 * Represents one file or folder on a connected device, inside a given service, as a node in the
 * program's file-system tree. It wraps an IDPathInfo snapshot (device, service, path, kind, size,
 * date), and most operations pass FullPath and Service straight to the device to copy, read,
 * write, rename, delete or create folders. After each such call it adjusts its child list through
 * AddChildNode, RemoveChildNoDelete or RefreshChildren. _RefreshChildren matches a fresh device
 * listing against the existing child nodes, so nodes survive a refresh. File content reaches the
 * computer either as a temporary cached copy (CachedFilePath) or by direct reads (ReadBytes,
 * DevicePathIStream), and a few top-level media folders get fixed icons and are kept from
 * deletion.
 */
using iExplorer.Utilities;
using TorriVo;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading;

namespace iExplorer
{
    public class IEDevicePathFSI : IEFileSystemItem, IComparable<IEDevicePathFSI>
    {

        /// <summary>
        /// Snapshot of the device entry. UpdatePathInfo and RefreshPathInfo replace it, and
        /// _RefreshChildren compares it with Equals to tell whether the entry changed on the
        /// device.
        /// </summary>
        IDeviceLibrary.IDPathInfo _idPathInfo;

        /// <summary>
        /// The node name is the entry's Filename, and null is passed as the display name.
        /// </summary>
        public IEDevicePathFSI(IEFileSystemItem parentFSI, IDeviceLibrary.IDPathInfo pathInfo)
            : base(parentFSI, FSItemType.DevicePath, pathInfo.Filename, null, pathInfo.IsDirectory)
        {
            _idPathInfo = pathInfo;
        }

        /// <summary>
        /// Same as above but with an explicit display name; CreatePaths uses it for a newly created
        /// empty file.
        /// </summary>
        public IEDevicePathFSI(IEFileSystemItem parentFSI, IDeviceLibrary.IDPathInfo pathInfo, string dispName)
            : base(parentFSI, FSItemType.DevicePath, pathInfo.Filename, dispName, pathInfo.IsDirectory)
        {
            _idPathInfo = pathInfo;
        }
        /// <summary>
        /// The device file behind this node, for reading it as a stream.
        /// </summary>
        public IDeviceLibrary.DeviceFile DevFile => _idPathInfo as IDeviceLibrary.DeviceFile ?? ((IDeviceLibrary.MobileDevice)Device).ServiceWithName(Service).GetDeviceFile(FullPath);

        public IDeviceLibrary.IDIDevice Device
        {
            get { return _idPathInfo.Device; }
        }
        public string Service
        {
            get { return _idPathInfo.Service; }
        }

        private void UpdatePathInfo(IDeviceLibrary.IDPathInfo newInfo)
        {
            // Takes in the fresh info from a parent's listing. A folder whose children were
            // already loaded lists them again, so the whole loaded subtree follows the device,
            // while folders never opened stay unloaded.
            _idPathInfo = newInfo;
            if (ChildrenLoadingStatus == IEFSIChildrenLoadingStatus.Loaded)
            {
                RefreshChildren();
            }
        }

        public override void RenameWithRelativePath(string newName)
        {
            // A null or empty name leaves the node and the device untouched.
            if (!string.IsNullOrEmpty(newName))
            {
                // Renamed on the device from its current path (set first, RelativePath would have
                // made FullPath the new one); the parent then lists it under the new name.
                this.MoveToParent(ParentNode as IEDevicePathFSI, newName);
                this.RelativePath = newName;
            }
        }

        /// <summary>
        /// Lists the folder on the device again: children still there keep their nodes (and get
        /// the device's new info), children gone are dropped and new ones are added. A file, or a
        /// folder no longer on the device, has no children.
        /// </summary>
        internal override List<FileSystemItem> _RefreshChildren()
        {
            var result = new List<FileSystemItem>();
            if (!_idPathInfo.IsDirectory) return result; // Not a directory, so has no children, ever.

            // Built anew from device, path and service rather than reusing the old snapshot, so
            // Exists and Children describe the device as it is now.
            IDeviceLibrary.IDPathInfo newInfo = new IDeviceLibrary.IDPathInfo(_idPathInfo.Device, _idPathInfo.FullPath, _idPathInfo.Service);
            if (!newInfo.Exists) return result;

            List<IDeviceLibrary.IDPathInfo> theChildren = newInfo.Children;
            // Only device-path children are carried over; any other kind of node in Children is
            // absent from the result and so is dropped.
            foreach (IEDevicePathFSI currentChild_DP in Children.OfType<IEDevicePathFSI>())
            {
                // A child matches only when both the name and the file-or-folder kind agree; a
                // file replaced by a folder of the same name is dropped and added again as a new
                // node.
                IDeviceLibrary.IDPathInfo matchingInfo = theChildren.FirstOrDefault(pathInfo => pathInfo.Filename == currentChild_DP.RelativePath && pathInfo.IsDirectory == currentChild_DP.IsDirectory);
                if (matchingInfo == null) continue;

                // Changed info means the device file may differ, so the local cached copy is
                // removed and the next CachedFilePath read downloads it again.
                if (!currentChild_DP._idPathInfo.Equals(matchingInfo))
                {
                    currentChild_DP.DeleteCachedFile();
                }
                currentChild_DP.UpdatePathInfo(matchingInfo);
                result.Add(currentChild_DP);
            }

            // Now go through new device path children, and add if needed.
            foreach (IDeviceLibrary.IDPathInfo newChild in theChildren)
            {
                // Compared against the nodes already kept, by name and kind; e.g. with a listing
                // of a and b where node a was kept, only b gets a new node.
                if (!result.Any(c => c.RelativePath == newChild.Filename && c.IsDirectory == newChild.IsDirectory))
                {
                    result.Add(new IEDevicePathFSI(this, newChild));
                }
            }
            return result;
        }

        public void DeleteCachedFile()
        {
            // Does nothing when no copy was made; otherwise it deletes the temporary file on the
            // computer and forgets its path.
            if (_cachedFilePath != null)
            {
                File.Delete(_cachedFilePath);
                _cachedFilePath = null;
            }
        }
        public override string CachedFilePath
        {
            get
            {
                // Downloaded lazily and only for files. After a successful copy the path is reused
                // until DeleteCachedFile clears it, while a failed copy leaves it null, so the
                // next read tries again.
                if (_cachedFilePath == null && !IsDirectory)
                {
                    try
                    {

                        string statusString = string.Format("Loading {0}", RelativePath);
                        // The download runs inside a status block labelled with the file's name.
                        Selmelin.MPStatusManager.SimpleStatusBlock(statusString, () =>
                        {
                            // The temp name comes from the display name with invalid characters
                            // removed.
                            string filename = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(DisplayName);

                            string tmpLoc = Path.Combine(MPUtilities.TempDirectory, filename);

                            // Manipulate the filename to make it unique (can happen for nested files)
                            tmpLoc = MPUtilities.IncrementFilePathIfNeeded(tmpLoc);

                            // Find out whether or not we can set the extension in this way
                            string extension_check = IDeviceLibrary.IDPathInfo.UnixGetPathExtension(RelativePath);
                            // When the device path has an extension it replaces the temp name's
                            // own, e.g. a temp name of notes and an extension of txt give
                            // notes.txt.
                            if (extension_check != null)
                            {
                                tmpLoc = Path.ChangeExtension(tmpLoc, extension_check);
                            }



                            string dpath = FullPath;

                            // Only a successful device copy sets the cache path; a failed one
                            // returns with it still null.
                            if (Device.CopyFromDeviceToComputer(dpath, tmpLoc, _idPathInfo.Service))
                            {
                                _cachedFilePath = tmpLoc;
                            }
                        });

                    }
                    catch (System.IO.DirectoryNotFoundException e)
                    {
                        LogViewer.LogEvent("Directory not found exception from IEDevicePathFSI CachedFilePath");

                        LogViewer.LogEvent("Exception details: " + e.ToString());

                        // A missing folder on the computer side is logged with full details, then
                        // thrown again as a general exception with a fixed message.
                        throw new Exception("Device path directory not found");
                    }
                }
                return _cachedFilePath;
            }
        }

        public override DateTime? DateModified
        {
            get
            {
                return _idPathInfo.DateModified;
            }
        }
        public override UInt64? FileLength
        {
            get
            {
                if (!IsDirectory)
                {
                    return _idPathInfo.FileLength;
                }
                else
                {
                    // A folder's size is its own entry's length plus every loaded child's
                    // FileLength, recursing through subfolders; e.g. an entry of 0 with children
                    // of 100 and 250 gives 350.
                    if (ChildrenLoadingStatus == IEFSIChildrenLoadingStatus.Loaded)
                    {
                        UInt64 totalFileLength = _idPathInfo.FileLength;
                        {
                            foreach (IEFileSystemItem item in Children)
                            {
                                UInt64? length = item.FileLength;
                                // One child of unknown size, such as a subfolder not yet loaded,
                                // makes the whole total unknown.
                                if (!length.HasValue)
                                {
                                    return null;
                                }
                                totalFileLength += length.Value;
                            }
                        }
                        return totalFileLength;

                    }

                    // Return null means for directories that cannot compute file size (not yet loaded).
                    return null;
                }
            }
        }
        public override uint WinStyleFileAttributes
        {
            get
            {
                // Flags are OR-ed together, so a folder named .git gets both hidden and directory.
                UInt32 retFileAttributes = 0;

                // The length check keeps an empty name from being indexed.
                if (RelativePath.Length > 0 && RelativePath[0] == '.')
                {
                    // Windows referes to dot-files as Hidden.
                    retFileAttributes |= MPUtilities.FILE_ATTRIBUTE_HIDDEN;
                }

                if (IsDirectory)
                {
                    retFileAttributes |= MPUtilities.FILE_ATTRIBUTE_DIRECTORY;
                }

                return retFileAttributes;
            }
        }


        public override bool AcceptsDrop
        {
            get
            {
                // Only folders can be drop targets.
                return IsDirectory;
            }
        }

        public override bool ShouldDelete
        {
            get
            {
                // These top-level folders are protected only in the media service ("/", or
                // "com.apple.afc" as the newer device root names it); the same paths in any other
                // service can be deleted.
                if (_idPathInfo.Service == "/" || _idPathInfo.Service == "com.apple.afc")
                {
                    // Whole paths are matched exactly, so /DCIM/100 or /dcim are not protected.
                    switch (FullPath)
                    {
                        case "/":
                        case "/DCIM":
                        case "/iTunes_Control":
                        case "/Photos":
                        case "/PhotoData":
                            return false;
                    }
                }
                    return true; 

            }
        }

        public override IETransferActionType GetTransferActionTypeWithFSI(IEFileSystemItem fsi, bool wantsCopy)
        {
            // Children are loaded first so the Contains check below sees the real contents of this
            // folder (asked on the UI thread by a drag, the load is only started: it waits on
            // that thread).
            LoadChildrenIfNeeded();

            // If the item to drop is already in us?  Do nothing!
            if (Children.Contains(fsi))
            {
                return IETransferActionType.Nothing;
            }
            else if (!wantsCopy && fsi.FSIType == FSItemType.DevicePath)
            {
                // A move is possible only within the same device and service. There the result is
                // Move when the source allows moving and MakeAlias otherwise, and every other
                // source, or a copy request, falls through to Copy.
                IEDevicePathFSI revFSI = fsi as IEDevicePathFSI;
                // If it's on the same device, then just move
                if (revFSI.Device == _idPathInfo.Device)
                {
                    // Two services on the same device cannot move into each other, so they copy.
                    if (revFSI._idPathInfo.Service == _idPathInfo.Service)
                    {

                        if (fsi.ShouldMove)
                        {
                            return IETransferActionType.Move;
                        }
                        else
                        {
                            return IETransferActionType.MakeAlias;
                        }
                    }
                }
            }

            // If we get to this point, the only possible action type
            // is a copy.  So we can just return it.
            return IETransferActionType.Copy;
        }

        public override void WriteStream(Stream stream)
        {
            // For a file nothing is written to the stream here.
            if (IsDirectory)
            {
                base.WriteStream(stream);
            }
        }

        public override File_System_Item.DragAndDrop.ReadableIStream OpenIStreamForRead()
        {
            if (IsDirectory)
            {
                return base.OpenIStreamForRead();
            }
            else // Now we want to read directly from the device
            {
                // The stream is built on this node and reads the device file itself, not the
                // cached copy.
                return new File_System_Item.DragAndDrop.DevicePathIStream(this);
            }
        }

        public bool isAppDirectoryRoot
        {
            get
            {
                // True when the parent is an app-access node; SpecialIconPath and CreateThumbnail
                // then pass Service to AppImageCachedPath to get the app's image.
                return (ParentNode.FSIType == FSItemType.AppAccess);
            }
        }

        // MARK: --- Special Icons ---
        public override string SpecialIconPath
        {
            get
            {
                // Icon precedence is the app image first, then a fixed icon chosen by full path,
                // then the base icon.
                if (isAppDirectoryRoot)
                {
                    return Device.AppImageCachedPath(Service);
                }

                String retVal = SpecialIconFileWithFullPath(FullPath);
                if (retVal != null) { return retVal; }

                return base.SpecialIconPath;
            }
        }

        public override void CreateThumbnail()
        {
            if (isAppDirectoryRoot)
            {

                // The returned path is not kept here, because SpecialIconPath asks for it again.
                // The status is set to Loaded directly rather than going through the base
                // thumbnail code.
                Device.AppImageCachedPath(Service);
                _specialIconStatus = IESpecialIconStatus.Loaded;
            }
            else
            {
                base.CreateThumbnail();
            }
        }

        public override IENavbarIconType NavbarIcon
        {
            get
            {
                // Chosen by exact display name, so media in lower case gets the plain folder icon.
                if (DisplayName == "Media") { return IENavbarIconType.Media; }
                else if (DisplayName == "Root") { return IENavbarIconType.Root; }
                else
                {
                    return IENavbarIconType.Folder;
                }
            }
        }


        // MARK: --- Drag And Drop ---
        public override FileSystemItem CopyFileNodeIntoChildren(FileSystemItem sourceFSI, IETransferActionType transferActionType, CancellationToken cancelToken, FileExistsBehavior fileExistsBehavior = FileExistsBehavior.replace, string targetFilename = null)
        {
            // Checked before any work, so a cancelled batch does not touch the device.
            cancelToken.ThrowIfCancellationRequested();

            IEFileSystemItem retItem = null;
            // Reading CachedFilePath may itself download the source to the computer first, as
            // IEDevicePathFSI.CachedFilePath does.
            string srcPath = sourceFSI.CachedFilePath;
            string destPath = MPUtilities.CombineDevicePath(FullPath, sourceFSI.FileNameForDragging ?? targetFilename);

            // Handle duplicate names ("file exists, overwrite?")
            IEFileSystemItem existingItem = Children.FirstOrDefault(x => x.DisplayName == (sourceFSI.FileNameForDragging ?? targetFilename));
            // An existing child of the same display name is handled by fileExistsBehavior: skip
            // returns it, abort returns null, increment picks a free name, and anything else
            // deletes it before copying.
            if (existingItem != null)
            {
                if (fileExistsBehavior == FileExistsBehavior.skip)
                {
                    return existingItem;
                }
                if (fileExistsBehavior == FileExistsBehavior.abort)
                {
                    return null;
                }
                if (fileExistsBehavior == FileExistsBehavior.increment)
                {
                    // Tries suffix 1, 2, and so on until the device has no such path; e.g. if the
                    // names for 1 and 2 exist, 3 is used. UnixIncrementPathString decides the
                    // exact form of the name.
                    int increment = 1;
                    string fname = sourceFSI.FileNameForDragging;
                    string incrementedPath = IDeviceLibrary.IDPathInfo.UnixIncrementPathString(destPath, increment);
                    while (Device.Exists(incrementedPath, Service))
                    {
                        increment++;
                        incrementedPath = IDeviceLibrary.IDPathInfo.UnixIncrementPathString(destPath, increment);
                    }
                    destPath = incrementedPath;
                }
                else
                {
                    // Replacing: removing the existing item deletes it on the device and lists the
                    // folder again before the copy starts.
                    RemoveChildNode(existingItem);
                }
            }


            bool copied;
            // Cancelling stops the transfer in progress.
            using (cancelToken.Register(CancelOperation))
                copied = Device.CopyFromComputerToDevice(srcPath, destPath, Service);
            // Checked again after the copy, so a cancelled transfer throws even if the device call
            // returned.
            cancelToken.ThrowIfCancellationRequested();
            // A failed copy returns null and adds no node.
            if (copied)
            {


                // The new node reads fresh info from the device at the final destination, which
                // may be an incremented name.
                IDeviceLibrary.IDPathInfo navInfo = new IDeviceLibrary.IDPathInfo(Device, destPath, Service);
                IEDevicePathFSI childPath = new IEDevicePathFSI(this, navInfo);

                AddChildNode(childPath);
                retItem = childPath;
            }

            return retItem;
        }

        // NOTE: folderName does not need to be sanitized
        public override IEFileSystemItem AddNewFolderChild(string folderName, bool focusAndRenameAfterCreation)
        {
            IEFileSystemItem retVal = null;

            string destPath = MPUtilities.CombineDevicePath(FullPath, folderName);

            // A folder of that name already listed is the one given (a folder copied onto one of the
            // same name merges into it; a second item of the name was listed twice, on every refresh).
            retVal = Children?.OfType<IEDevicePathFSI>().FirstOrDefault(x => x.IsDirectory && x.RelativePath == folderName);
            if (retVal != null)
            {
                return retVal;
            }

            // Returns null when the device does not create the folder. Otherwise the node is added
            // directly, without listing the folder again.
            if (Device.CreateDirectory(destPath, Service))
            {
                IDeviceLibrary.IDPathInfo navInfo = new IDeviceLibrary.IDPathInfo(Device, destPath, Service);
                IEDevicePathFSI childPath = new IEDevicePathFSI(this, navInfo);
                AddChildNode(childPath);

                retVal = childPath;
            }


            return retVal;

        }

        // MARK: --- Context Menu options ---

        public override bool IsReadOnly => false;

        public override void RemoveChildNode(IEFileSystemItem thisChild)
        {
            // The cast requires a device-path child; any other node throws InvalidCastException.
            IEDevicePathFSI dpath = (IEDevicePathFSI)thisChild;
            if (dpath.IsDirectory)
            {
                Device.DeleteDirectory(dpath.FullPath, true /*Full Delete*/, dpath.Service, false /*Not Recursive*/);
            }
            else
            {
                Device.DeleteFile(dpath.FullPath, dpath.Service, false);
            }

            // The device entry is deleted first, then the folder is listed again so the removed
            // node drops out of Children.
            RefreshChildren();
        }


        public void RemoveChildNoDelete(IEDevicePathFSI child)
        {
            // Children is replaced by a new bag without the child, and nothing is deleted on the
            // device; MoveToParent relies on this after a rename.
            Children = new System.Collections.Concurrent.ConcurrentBag<FileSystemItem>(Children.Where(x => x != child));
        }

        public IEDevicePathFSI CreatePaths(string path, bool isDirectory)
        {
            // A leading or trailing slash gives an empty first or last part, and those are
            // dropped; e.g. /a/b/ becomes a and b. Empty parts in the middle, as in a//b, stay.
            List<String> pathComps = new List<string>(path.Split('/'));
            if (pathComps.Count > 0 && pathComps[0] == "")
            {
                pathComps.RemoveAt(0);
            }
            if (pathComps.Count > 0 && pathComps[pathComps.Count - 1] == "")
            {
                pathComps.RemoveAt(pathComps.Count - 1);
            }

            // An empty path or / returns this node itself.
            if (pathComps.Count == 0) { return this; }

            return CreatePaths(pathComps, isDirectory);
        }

        private IEDevicePathFSI CreatePaths(List<string> pathComps, bool isDirectory)
        {

            // Walks one component per level and creates what is missing. Every component but the
            // last is made a folder, and the last only when isDirectory is set. Returns the
            // deepest node, or null when a folder could not be created.
            if (pathComps.Count == 0) { return null; }
            string name = pathComps[0];
            // An existing device-path child of that name is reused as it is.
            IEDevicePathFSI child = ChildWithPath(name) as IEDevicePathFSI;
            if (child == null)
            {
                if (pathComps.Count > 1 || isDirectory)
                {
                    child = (IEDevicePathFSI)AddNewFolderChild(name, false);
                }
                else // == 1 and is a file
                {
                    string target = FullPath;
                    if (!target.EndsWith("/"))
                    {
                        target += "/";
                    }
                    target += name;


                    // An empty file is created by writing zero bytes at offset 0.
                    Device.WriteBytesToFile(target, Service, 0, 0, new byte[] { }, false);
                    IDeviceLibrary.IDPathInfo info = new IDeviceLibrary.IDPathInfo(Device, target, Service);
                    child = new IEDevicePathFSI(this, info, name);
                    AddChildNode(child);
                }
            }
            if (pathComps.Count == 1 || child == null)
            {
                return child;
            }

            pathComps.RemoveAt(0);

            return child.CreatePaths(pathComps, isDirectory);
        }

        public override void AddChildNode(IEFileSystemItem thisChild)
        {
            // A child already present is ignored. After adding, Children is assigned a new bag
            // holding the same items.
            if (!Children.Contains(thisChild))
            {
                Children.Add(thisChild);
                Children = new System.Collections.Concurrent.ConcurrentBag<FileSystemItem>(Children);
            }
        }

        public void MoveToParent(IEDevicePathFSI parentNodeInSameService, string newName = null)
        {
            // Does nothing when the current parent is not a device path. Otherwise the target is
            // the new parent's folder plus newName, or the current name, e.g. parent /Docs and
            // a.txt give /Docs/a.txt.
            if (ParentNode.FSIType == FSItemType.DevicePath)
            {
                string newTargetPath = parentNodeInSameService.FullPath;
                // The slash check keeps the root from producing //name.
                if (!newTargetPath.EndsWith("/"))
                {
                    newTargetPath += "/";
                }
                if (newName == null)
                {
                    newTargetPath += RelativePath;
                }
                else
                {
                    newTargetPath += newName;
                }


                Device.Rename(FullPath, newTargetPath, Service);
                IEDevicePathFSI parentNodeOldService = (IEDevicePathFSI)ParentNode;

                // This node is dropped from the old parent without deleting on the device, and the
                // new parent's refresh creates a fresh node for the moved entry.
                parentNodeOldService.RemoveChildNoDelete(this);

                parentNodeInSameService.RefreshChildren();

            }
        }

        public IEDeviceRootFSI DeviceRootFSI
        {
            get
            {
                IEFileSystemItem node = this;
                // Climbs parents until it reaches a Device node; the as-cast gives null if that
                // node is not an IEDeviceRootFSI.
                while (node.FSIType != FSItemType.Device)
                {
                    node = node.ParentNode;
                }
                return node as IEDeviceRootFSI;
            }
        }

        public override IEFileSystemItem MoveWithNewFullPath(string newFullPath)
        {
            // oldPath holds the current parent, which is refreshed and reselected after the move.
            IEFileSystemItem oldPath = ParentNode;
            // The device expects forward slashes.
            newFullPath = newFullPath.Replace(@"\", "/");
            Device.Rename(FullPath, newFullPath, Service);

            // Need to slash it back so iExplorer hierarchy works.
            newFullPath = newFullPath.Replace(@"/", @"\");

            // Finds the destination's parent from the top node using the backslash form; e.g.
            // /Docs/a.txt becomes \Docs\a.txt, so the folder is \Docs and the name is a.txt.
            IEFileSystemItem oldParent = DefaultTopMostNode.ChildWithPath(Path.GetDirectoryName(newFullPath));

            // Both folders are listed again, so the node leaves the old folder and appears in the
            // new one; the node returned is the new one, found by name.
            oldParent.RefreshChildren();
            oldPath.RefreshChildren();

            oldParent.RefreshUI();
            oldPath.IsSelectedInNavbar = true;

            return oldParent.ChildWithPath(Path.GetFileName(newFullPath));
        }


        // MARK: --- Context Menu ---

        public override bool IsTopMostType => _relativePath == "/";


        // MARK: --- Behavior properties ---
        public override bool CanBeRenamed
        {
            // A relative path of / marks a service root, which cannot be renamed.
            get { return _relativePath != "/"; }
        }
        public override bool CanBeRemoved
        {
            get { return true; }
        }

        // Support functions:
        public override bool HandlesContextMenu_Open { get { return true; } }
        public override bool HandlesContextMenu_OpenWith { get { return IsDirectory == false; } }
        public override bool HandlesContextMenu_AddBookmark { get { return IsDirectory; } }
        public override bool HandlesContextMenu_Copy { get { return true; } }
        public override bool HandlesContextMenu_Paste { get { return true; } }
        public override bool HandlesContextMenu_Duplicate { get { return true; } }
        public override bool HandlesContextMenu_Delete { get { return this.RelativePath != "/"; } }
        public override bool HandlesContextMenu_NewFolder { get { return (_fileOrFolder == IEFileSystemItemFolderOrFile.Folder); } }
        public override bool HandlesContextMenu_AddFiles { get { return IsDirectory; } } // files are added into a folder, as on this computer
        public override bool HandlesContextMenu_ExportToDestination { get { return true; } }
        public override bool HandlesContextMenu_ViewInExplorer { get { return false; } }


        // MARK: --- Mounting Support ---
        public override bool IsMountable { get { return IsDirectory; } }
        public override string MountedRelativePath
        {
            get
            {
                // A service root is named after its service, except the media-service roots, which
                // use their display name.
                if (_relativePath == "/")
                {
                    // Root, but not the AFC root
                    if (Service.Contains("com.apple.afc") == false && Service != "/")
                    {
                        return Service;
                    }
                    else
                    {
                        return this.DisplayName;
                    }
                }
                else
                {
                    return RelativePath;
                }
            }
        }
        public override IEnumerable<FileSystemItem> MountedChildren
        {
            get
            {
                if (IsDirectory == false) { return null; }


                // While children are still loading it waits in 0.5 s steps, at most 4 s (8
                // sleeps). If loading still has not finished, an empty list is returned, and files
                // return null.
                int maxWaitTime = 4;
                if (ChildrenLoadingStatus == IEFSIChildrenLoadingStatus.Loading)
                {
                    for (double waitTimeVal = 0; ChildrenLoadingStatus == IEFSIChildrenLoadingStatus.Loading && waitTimeVal < maxWaitTime; waitTimeVal += 0.5)
                    {
                        System.Threading.Thread.Sleep(500);
                    }
                }

                List<IEFileSystemItem> rtn = new List<IEFileSystemItem>();
                if (ChildrenLoadingStatus == IEFSIChildrenLoadingStatus.Loaded)
                {
                    rtn.AddRange(Children);
                }
                return rtn;
            }
        }

        /// <summary>
        /// This two-argument read leaves the file open (autoclose false).
        /// </summary>
        public override byte[] ReadBytes(long dataOffset, int dataLength) => ReadBytes(dataOffset, dataLength, false);

        public override byte[] ReadBytes(long dataOffset, int dataLength, bool autoclose = true)
        {
            if (!IsDirectory)
            {
                // Only the bytes the device gave back (fewer near the end of the file, so a
                // chunked copy sees the end). Folders return null.
                byte[] bytes = new byte[dataLength];
                // E.g. asking 4096 bytes at offset 10000 of a 12000-byte file reads 2000 and
                // returns a 2000-byte array.
                int read = Device.ReadBytesFromFile(FullPath, Service, dataOffset, dataLength, bytes, autoclose);
                if (read < dataLength)
                    Array.Resize(ref bytes, read);
                return bytes;
            }
            return null;
        }

        /// <summary>
        /// Unlike ReadBytes, the two-argument write closes the file afterwards (autoclose true).
        /// </summary>
        public override int WriteBytes(long dataOffset, byte[] buffer) => WriteBytes(dataOffset, buffer, true);

        public override int WriteBytes(long dataOffset, byte[] buffer, bool autoclose = true)
        {
            if (!IsDirectory)
            {
                // Writes the whole buffer at dataOffset; folders write nothing and report 0.
                return (int)Device.WriteBytesToFile(FullPath, Service, dataOffset, buffer.Length, buffer, autoclose);
            }
            return 0;
        }


        /// <summary>
        /// Copies the file from the device to path in one device transfer; a failed copy throws.
        /// Cancelling stops the transfer in progress.
        /// </summary>
        public override void CopyFileToPath(string path, CancellationToken cancelToken)
        {
            cancelToken.ThrowIfCancellationRequested();
            bool copied;
            using (cancelToken.Register(CancelOperation))
                copied = Device.CopyFromDeviceToComputer(FullPath, path, Service);
            if (!copied)
            {
                // A cancelled transfer surfaces as cancellation rather than as an IOException.
                cancelToken.ThrowIfCancellationRequested();
                throw new IOException("Could not copy " + FullPath + " from the device");
            }
        }

        public override void CancelOperation()
        {
            // Registered on the cancel token during both copy methods, so cancelling calls the
            // device's CancelTransfer.
            Device.CancelTransfer();
        }

        #region Refresh Path Info Methods
        /// <summary>
        ///  Resets IDeviceLibrary.IDPathInfo instance to the current state of the file on disk
        /// </summary>
        public void RefreshPathInfo()
        {
            // Unlike UpdatePathInfo, this neither lists children again nor clears the cached file.
            _idPathInfo = new IDeviceLibrary.IDPathInfo(Device, FullPath, Service);
        }
        #endregion
    

        #region SpecialIcons
        public static string SpecialIconFileWithFullPath(string fp)
        {

            // Matched on the exact full path whatever the service, and returns a WPF pack resource
            // path or null.
            if ((fp == "/DCIM") || (fp == "/PhotoData") || (fp == "/Photos") || (fp == "/PhotoStreamsData"))
            {
                return "/iExplorer;component/Images/Custom Folder Images/Photos256.png";
            }
            else if (fp == "/")
            {
                return "/iExplorer;component/Images/Custom Folder Images/Home256.png";
            }
            else if (fp == "/Books")
            {
                return "/iExplorer;component/Images/Custom Folder Images/Books256.png";
            }
            else if (fp == "/Recordings")
            {
                return "/iExplorer;component/Images/Custom Folder Images/Recordings256.png";
            }
            else if (fp == "/Purchases")
            {
                return "/iExplorer;component/Images/Custom Folder Images/Purchases256.png";
            }
            else if (fp == "/Safari")
            {
                return "/iExplorer;component/Images/Custom Folder Images/Safari256.png";
            }
            else if (fp == "/ApplicationArchives")
            {
                return "/iExplorer;component/Images/Custom Folder Images/Applications256.png";
            }
            return null;
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get
            {
                String img = SpecialIconFileWithFullPath(FullPath);

                // Folders with a fixed icon always report Loaded, except at an app's top folder,
                // which reports the status CreateThumbnail stored.
                if (img != null && !(isAppDirectoryRoot))
                {
                    return IESpecialIconStatus.Loaded;
                }
                else
                {
                    return _specialIconStatus;
                }
            }
            set
            {
                // Setting goes to the base, which stores the status returned for folders without a
                // fixed icon.
                base.SpecialIconStatus = value;
            }
        }
        #endregion
        #region IComparable<IEDevicePathFSI> Members
        public int CompareTo(IEDevicePathFSI other)
        {
            // Orders nodes by DisplayName with the culture-sensitive string comparison.
            return DisplayName.CompareTo(other.DisplayName);
        }
        #endregion
    }
}
