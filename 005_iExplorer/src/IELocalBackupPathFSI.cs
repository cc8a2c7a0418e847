// A domain, folder or file of a local backup, or a group of domains (AppDomain-…) in the backup
// explorer. Written from its caller (IELocalBackupExplorerFSI), after the iCloud twin
// (IEICloudBackupPathFSI) and the older IEBackupPathFSI.2.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using iExplorer.Backup_Management;
using iExplorer.File_System_Item.DragAndDrop;

namespace iExplorer
{
    public class IELocalBackupPathFSI : IEBackupPathFSI
    {
        private readonly List<MPDeviceBackupNode> _groupNodes;

        /// <summary>
        /// A group of domains that share the part of their names before '-' (e.g. AppDomain);
        /// its children are the domains, shown by the rest of their names.
        /// </summary>
        public IELocalBackupPathFSI(FileSystemItem parent, string groupName, List<MPDeviceBackupNode> groupNodes) : base(parent, FSItemType.DeviceBackupPath)
        {
            _groupNodes = groupNodes;
            _displayName = groupName;
            RelativePath = groupName;
            setupAsFileOrFolder(true);
        }

        /// <summary>
        /// A domain root (empty relative path), a folder or a file of the backup.
        /// </summary>
        public IELocalBackupPathFSI(FileSystemItem parent, MPDeviceBackupNode node) : base(parent, FSItemType.DeviceBackupPath)
        {
            DeviceBackupNode = node;
            bool isDomainRoot = string.IsNullOrEmpty(node?.relativePath);
            // Inside a group a domain shows the rest of its name (AppDomain-com.x shows com.x).
            _displayName = !isDomainRoot ? node.Name
                : (parent as IELocalBackupPathFSI)?._groupNodes != null ? node.DomainSubGroup ?? node.DomainName : node?.DomainName;
            RelativePath = _displayName;
            setupAsFileOrFolder(node == null || isDomainRoot || node.IsFolder);
        }

        /// <summary>
        /// The backup's record of this item; null for a group of domains.
        /// </summary>
        public MPDeviceBackupNode DeviceBackupNode { get; }

        internal override List<FileSystemItem> _RefreshChildren()
        {
            if (!IsDirectory)
                return null;
            IEnumerable<MPDeviceBackupNode> nodes = _groupNodes ?? DeviceBackupNode?.Children ?? new List<MPDeviceBackupNode>();
            return nodes.Where(x => x != null).Select(x => (FileSystemItem)new IELocalBackupPathFSI(this, x)).ToList();
        }

        /// <summary>
        /// The file's path on this computer (decrypted first for an encrypted backup).
        /// </summary>
        public override string LocalPath
        {
            get { return IsDirectory ? null : DeviceBackupNode?.GetCachedPath(); }
        }

        public override string CachedFilePath
        {
            get { return LocalPath; }
        }

        public override bool CachedFilePathIsLoaded
        {
            get { return !IsDirectory && DeviceBackupNode?.CachedFilePath != null; }
        }

        public override string _CacheFile()
        {
            return LocalPath;
        }

        public override ulong? FileLength
        {
            get
            {
                if (IsDirectory) return null;
                long? length = DeviceBackupNode?.FileLength;
                return length.HasValue ? (ulong)length.Value : (ulong?)null;
            }
        }

        public override byte[] ReadBytes(long dataOffset, int dataLength, bool autoClose = true)
        {
            string path = LocalPath;
            if (path == null || !File.Exists(path)) return null;
            using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                if (dataOffset >= stream.Length) return new byte[0];
                stream.Seek(dataOffset, SeekOrigin.Begin);
                var buffer = new byte[(int)System.Math.Min(dataLength, stream.Length - dataOffset)];
                int read = stream.Read(buffer, 0, buffer.Length);
                return read == buffer.Length ? buffer : buffer.Take(read).ToArray();
            }
        }

        public override ReadableIStream OpenIStreamForRead()
        {
            return IsDirectory || LocalPath == null ? null : new LocalPathIStream(LocalPath);
        }

        public override bool IsReadOnly
        {
            get { return true; }
        }

        public override bool IsMountable
        {
            get { return IsDirectory; }
        }

        public override string MountedRelativePath
        {
            get { return DisplayName; }
        }

        public override bool HandlesContextMenu_OpenWith
        {
            get { return !IsDirectory; }
        }

        public override bool HandlesContextMenu_Copy
        {
            get { return true; }
        }

        public override bool HandlesContextMenu_ExportToDestination
        {
            get { return true; }
        }

        public override bool HandlesContextMenu_ViewInExplorer
        {
            get { return !IsDirectory; }
        }
    }
}
