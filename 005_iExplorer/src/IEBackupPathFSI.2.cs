/*
 * Represents one file or folder inside a device backup, addressed by a backup domain plus a
 * relative path, and answers every question about it by asking the shared backup object in
 * BackupRootFSI. The constructor decides once whether the item is a folder or a file. Folders
 * build their children lazily in RefreshChildren, creating one instance per child path with the
 * same domain. Files keep two delegates that ask the backup for the local copy's path and length
 * on demand. Reads then go through a read-only IELocalFSI over that local path, created the first
 * time it is needed.
 */
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows.Controls;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Utilities;

namespace iExplorer
{
    class IEBackupPathFSI : IEFileSystemItem
    {
        /// <summary>
        /// Backup domain passed to every backup query and handed unchanged to each child created in
        /// RefreshChildren.
        /// </summary>
        String _domainName;
        delegate string LocalPathDelegate();
        LocalPathDelegate _localPath; // A backup can either be a directory or local path, we we have a function to generate the local path if we need it.
        IELocalFSI _localFSI;
        /// <summary>
        /// Set only for files; left null for folders, so FileLength reports null for them.
        /// </summary>
        delegate ulong? FileLengthDelegate();
        FileLengthDelegate _fileLength;

        public IEBackupPathFSI(IEFileSystemItem parent, String domain, String itemName)
            : base(parent, FSItemType.DeviceBackupPath, true)
        {
            // _relativePath must be set before FullPath is read further down, because the folder
            // check below is made with FullPath.
            _relativePath = itemName;
            _domainName   = domain;
            
            // The domain root arrives as "/", so it is shown under its domain name instead of a
            // bare slash.
            if (itemName == "/") {
                _displayName = domain;
            } else {
                _displayName = itemName;
            }
            
            var backup = BackupRootFSI.Backup;
            if ( backup.IsItemFolder(FullPath, domain) ) {
                _fileOrFolder      = IEFileSystemItemFolderOrFile.Folder;
                _children          = new ObservableCollection<IEFileSystemItem>();
                _navbarChildren    = new ObservableCollection<IEFileSystemItem>();
                // A single placeholder child in both collections gives the folder something to
                // expand before RefreshChildren replaces it with real entries.
                var dummyFSI       = new IEFSIDummy(this);
                _children.Add(dummyFSI);
                _navbarChildren.Add(dummyFSI);
                _localPath = null;
                _fileLength = null;
            } else {
                _fileOrFolder = IEFileSystemItemFolderOrFile.File;
                // The lambdas read FullPath and query the backup each time they run, so a lookup
                // happens on every LocalPath or FileLength access rather than once here.
                _localPath = () => { return backup.ItemLocalPath(FullPath, domain); };
                _fileLength = () => { return backup.ItemFileLength(FullPath, domain); };
            }
        }

        // RefreshChildren
        override public void RefreshChildren()
        {
            lock (_children) {
                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;
                
                // The rebuild runs through the main window because _children is an
                // ObservableCollection that the UI is bound to.
                IEMainWindow.InvokeOnActiveOrNow(true, () => {
                    _children.Clear();
                    var backup = BackupRootFSI.Backup;
                    
                    var fullPath = FullPath;
                    if ( backup.IsItemFolder(fullPath, _domainName) ) {
                        string [] childPaths = backup.ItemChildren(fullPath, _domainName);
                        // If ItemChildren returns null, the folder is left with the empty list
                        // produced by Clear.
                        if (childPaths != null) {
                            while (_children.Count > 0) {
                                _children.RemoveAt(0);
                            }
                            foreach (var cP in childPaths) {
                                var newChild = new IEBackupPathFSI(this, _domainName, cP);
                                _children.Add(newChild);
                            }
                        }
                    }
                });
                
                // The status moves to Loaded only after the navbar copy has been rebuilt from the
                // new children.
                RefreshNavbarChildren();
                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
                _lastRefreshChildrenDate = DateTime.Now;
            }
        }

        // WriteStream
        override public void WriteStream(System.IO.Stream stream)
        {
            if (IsDirectory) {
                // Only folders pass the stream to the base class; for a file, nothing is written
                // to it.
                base.WriteStream(stream);   
            }
        }

        // OpenIStreamForRead
        override public ReadableIStream OpenIStreamForRead()
        {
            return (IsDirectory) ? null : new LocalPathIStream( LocalFSI );
        }

        #region Get File System Item statistics

        override public string LocalPath {
            get {
                // Null for folders, whose delegate is never set; for files the path is fetched
                // from the backup on each read.
                return (_localPath != null) ? _localPath() : null;
            }
        }

        override public string CachedFilePath {
            get { return LocalPath; }
        }

        IELocalFSI LocalFSI {
            get {
                if (IsDirectory) {
                    return null;
                }
                // Built once on first use, with whatever LocalPath returns at that moment, and
                // reused afterwards; it is read-only and has no parent.
                return _localFSI ?? (_localFSI = new IELocalFSI(null, LocalPath, isReadOnly: true, cacheFileEnabled: true ));
            }
        }

        override public ulong? FileLength {
            get {
                return (_fileLength != null) ? _fileLength() : (ulong?)null;
            }
            // The length comes from the backup, so assignments are ignored.
            set {}
        }
        #endregion

        #region Read/Write File Data from LocalFSI
        override public byte[] ReadBytes(long dataOffset, int dataLength)
        {
            return LocalFSI.ReadBytes(dataOffset, dataLength);
        }

        override public int WriteBytes(long dataOffset, byte[] buffer)
        {
            return LocalFSI.WriteBytes(dataOffset, buffer);
        }
        #endregion
        
        #region Handle context menu
        override public bool IsReadOnly() { return true; }
        
        override public bool HandlesContextMenu_Open        { get { return true; } }
        override public bool HandlesContextMenu_OpenWith    { get { return !IsDirectory; } }
        override public bool HandlesContextMenu_AddBookmark { get { return  IsDirectory; } }
        override public bool HandlesContextMenu_Copy        { get { return true; } }
        override public bool HandlesContextMenu_ExportToDestination { get { return true; } }
        override public bool HandlesContextMenu_ViewInExplorer { get { return !IsDirectory; } }
        override public bool IsMountable { get { return true; } } // We can mount a Backup path

        override public string MountedRelativePath {
            get {
                // Mounting the domain root ("/") uses the domain name as its path; any other item
                // mounts under its relative path.
                return (_relativePath == "/") ? _domainName : _relativePath;
            }
        }
        #endregion

        /// <summary>
        /// Reported as loaded because CachedFilePath is computed on request rather than downloaded.
        /// </summary>
        override public bool CachedFilePathIsLoaded { get { return true; } }
    }
}
