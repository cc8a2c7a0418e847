/*
 * Represents one file or directory inside an iCloud backup, wrapping an MBSFile record. Whether it
 * is a directory comes from the S_IFDIR bit of the record's Unix mode. Directories build their
 * children on demand by asking the owning backup node for the entries at their full relative path
 * and domain. Each entry is wrapped in a new node of this type. Reading, writing and streaming a
 * file go through an IELocalFSI over LocalPath, created on first use and kept in Cache.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ICloudBackup;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Properties;
using iExplorer.Tasks;
using iExplorer.Utilities;

namespace iExplorer
{
    class IEICloudBackupPathFSI : IEBackupPathFSI
    {
        const uint S_IFDIR = 0x4000; // directory (on unix)

        private IEICloudBackupFSI _backupFSI;
        private MBSFile _file;
        public MBSFile File { get { return _file; }
            private set
            {
                // Raises notifications only on an actual change, and raises FileLength too,
                // because that value comes from File.
                if (Equals(_file, value))
                    return;

                _file = value;
                OnPropertyChanged("FileLength");
                OnPropertyChanged("File");
            }
        }

        private string _domainName;

        public IEICloudBackupPathFSI(FileSystemItem parent, IEICloudBackupFSI backupFSI, MBSFile file) : base(parent, FSItemType.DeviceBackupPath)
        {
            _backupFSI = backupFSI;
            File = file;
            // Only the last path segment is kept, so "Library/Prefs/a.plist" gives "a.plist". The
            // full path stays in File.RelativePath, where child lookups read it.
            RelativePath = Path.GetFileName(file.RelativePath);
            _domainName = file.Domain;
            // A domain's root record has an empty relative path, so it is shown under the domain
            // name instead.
            _displayName = file.RelativePath.Length == 0 ? _domainName : this.RelativePath;
            // Example: mode 0x41ED AND 0x4000 is non-zero, so it is a folder; mode 0x81A4 AND
            // 0x4000 is zero, so it is a file.
            setupAsFileOrFolder(((S_IFDIR & file.Attributes.Mode) != 0 ));
        }

        internal override List<FileSystemItem> _RefreshChildren()
        {
            if (IsDirectory)
            {
                // A null result becomes an empty list, so an unlisted directory simply has no
                // children.
                List<MBSFile> files = _backupFSI.GetChildrenAtPath(File.RelativePath, File.Domain) ?? new List<MBSFile>();
                return files?.Select(x => new IEICloudBackupPathFSI(this, _backupFSI, x)).Cast<FileSystemItem>().ToList();
            }
            // A file has no children.
            return null;
        }

        public override void WriteStream(Stream stream)
        {
            // Writing a directory leaves the stream untouched.
            if (!IsDirectory)
                base.WriteStream(stream);
        }

        public override ReadableIStream OpenIStreamForRead()
        {
            // Directories have no readable stream and get null.
            if (!IsDirectory)
                return new LocalPathIStream(this.LocalFSI);

            return null;
        }

        IELocalFSI LocalFSI
        {
            get
            {
                const string storedName = "iExplorer.IEICloudBackupPathFSI.LocalFSI";
                // The key is a constant, so the result is decided on first access. A directory
                // stores null; a file stores a new IELocalFSI over LocalPath.
                if (Cache.Contains(storedName))
                    return Cache.Retrieve<IELocalFSI>(storedName);

                if (IsDirectory)
                {
                    Cache.Store<IELocalFSI>(storedName, null);
                    return null;
                }

                var newFsi = new IELocalFSI(null, LocalPath, true, true);
                Cache.Store(storedName, newFsi);
                return newFsi;
            }
        }

        public override ulong? FileLength
        {
            get
            {
                if (IsDirectory)
                    return null;
                // Comes from the backup record's size; it is null when File is null.
                return this.File?.Size;
            }
        }

        public override byte[] ReadBytes(long dataOffset, int dataLength, bool autoclose = true)
        {
            // Delegates to the cached local item. For a directory, LocalFSI is null, so this call
            // and WriteBytes throw NullReferenceException.
            return LocalFSI.ReadBytes(dataOffset, dataLength, autoclose);
        }

        public override int WriteBytes(long dataOffset, byte[] buffer, bool autoclose = true)
        {
            return LocalFSI.WriteBytes(dataOffset, buffer, autoclose);
        }

        public override bool HandlesContextMenu_OpenWith
        {
            get
            {
                return !IsDirectory;
            }
        }
        public override bool HandlesContextMenu_Copy
        {
            get
            {
                return true;
            }
        }
        public override bool HandlesContextMenu_ExportToDestination
        {
            get
            {
                return true;
            }
        }
        public override bool HandlesContextMenu_ViewInExplorer
        {
            get
            {
                return !IsDirectory;
            }
        }

        public override bool IsMountable
        {
            get
            {
                // Only directories can be mounted.
                return this.IsDirectory;
            }
        }

        public override string MountedRelativePath
        {
            get
            {
                // The root path, "/" or empty, is mounted under the domain name.
                if (this.RelativePath == "/" || string.IsNullOrEmpty(this.RelativePath))
                    return _domainName;

                return this.RelativePath;
            }
        }

        public override bool CachedFilePathIsLoaded
        {
            get => true;
        }

        /// <summary>
        /// Static, so every instance shares this one factory and its scheduler.
        /// </summary>
        static System.Threading.Tasks.TaskFactory _cacheTaskFactory = new System.Threading.Tasks.TaskFactory(new Utilities.LimitedConcurrencyLevelTaskScheduler(5));

    }
}
