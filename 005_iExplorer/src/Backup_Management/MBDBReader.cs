using System.Collections.Generic;
using System.IO;
using System.Linq;
using iExplorer.Backup_Management.IOSBackupLib;

namespace iExplorer.Backup_Management
{
    /// <summary>
    /// Reads the file catalog of backups made by iOS 5 to 9 (Manifest.mbdb) into backup nodes.
    /// Each domain gets a folder node of its own (path '') when the catalog lists none.
    /// </summary>
    public class MBDBReader
    {
        public const string ManifestFileName = "Manifest.mbdb";

        public MBDBReader(MPDeviceBackup backup)
        {
            Backup = backup;
        }

        public MPDeviceBackup Backup { get; }

        private List<MPDeviceBackupNode> _backupNodes;

        /// <summary>
        /// Every node of the backup, read once; null when the backup has no Manifest.mbdb.
        /// </summary>
        public List<MPDeviceBackupNode> BackupNodes
        {
            get
            {
                if (_backupNodes != null) return _backupNodes;
                var path = Path.Combine(Backup.Location, ManifestFileName);
                if (!File.Exists(path)) return null;

                var records = MBFileRecord.ReadAll(path);
                var withRoot = new HashSet<string>(records.Where(x => x.RelativePath == "").Select(x => x.Domain));
                records.AddRange(records.Select(x => x.Domain).Distinct().Where(d => !withRoot.Contains(d)).ToList()
                    .Select(d => new MBFileRecord { Domain = d, RelativePath = "", Mode = 0x41ED }));
                return _backupNodes = records.Select(x => new MPDeviceBackupNode(x, Backup)).ToList();
            }
        }
    }
}
