using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using iExplorer.Utilities;

namespace iExplorer.Backup_Management
{
    /// <summary>
    /// Reads the file catalog of backups made by iOS 10 and later: Manifest.db, table Files
    /// (fileID, domain, relativePath, flags, file), each file stored at fileID[0..2]/fileID. In an
    /// encrypted backup Manifest.db itself is encrypted with the manifest key and is read from a
    /// decrypted copy.
    /// </summary>
    public class ManifestDBReader
    {
        public const string ManifestFileName = "Manifest.db";

        public ManifestDBReader(MPDeviceBackup backup)
        {
            Backup = backup;
        }

        public MPDeviceBackup Backup { get; }

        public static bool ValidManifestInDirectory(string directory)
        {
            var path = Path.Combine(directory, ManifestFileName);
            return File.Exists(path) && new FileInfo(path).Length > 0;
        }

        private string _dbPath;

        /// <summary>
        /// The database to read: Manifest.db, or its decrypted copy for an encrypted backup (made
        /// once, after the password was accepted).
        /// </summary>
        public string DBPath
        {
            get
            {
                if (_dbPath != null) return _dbPath;
                var path = Path.Combine(Backup.Location, ManifestFileName);
                var manifestKey = Backup.Metadata?.ManifestKey;
                if (Backup.IsEncrypted && manifestKey != null)
                {
                    if (Backup.Decryptor == null) return null;
                    path = Backup.Decryptor.GetDecryptedItem(path, manifestKey, ".db");
                }
                return _dbPath = path;
            }
        }

        /// <summary>
        /// One node for each domain: its own row (relativePath ''), or a folder node made for it
        /// when the catalog has no such row.
        /// </summary>
        public List<MPDeviceBackupNode> ReadDomainNodes()
        {
            var domains = Query("SELECT DISTINCT domain FROM Files ORDER BY domain", null).Select(x => x["domain"] as string).ToList();
            var roots = Query("SELECT * FROM Files WHERE relativePath = ''", null).ToDictionary(x => x["domain"] as string);
            return domains.Select(d => NodeForRow(roots.ValueOrDefault(d) ??
                new Dictionary<string, object> { { "fileID", null }, { "domain", d }, { "relativePath", "" }, { "flags", 2L }, { "file", null } })).ToList();
        }

        public MPDeviceBackupNode ReadFileNode(string domain, string path)
        {
            var row = Query("SELECT * FROM Files WHERE domain = @domain AND relativePath = @path",
                new Dictionary<string, object> { { "@domain", domain }, { "@path", path ?? "" } }).FirstOrDefault();
            return row == null ? null : NodeForRow(row);
        }

        /// <summary>
        /// The direct children of a folder (for a domain root: the paths with no slash).
        /// </summary>
        public List<MPDeviceBackupNode> ReadChildNodes(string domain, string relativePath)
        {
            var prefix = string.IsNullOrEmpty(relativePath) ? "" : relativePath + "/";
            var rows = Query("SELECT * FROM Files WHERE domain = @domain AND relativePath <> '' AND substr(relativePath, 1, @len) = @prefix",
                new Dictionary<string, object> { { "@domain", domain }, { "@len", prefix.Length }, { "@prefix", prefix } });
            return rows.Where(x => !((string)x["relativePath"]).Substring(prefix.Length).Contains('/'))
                .OrderBy(x => (string)x["relativePath"]).Select(NodeForRow).ToList();
        }

        MPDeviceBackupNode NodeForRow(Dictionary<string, object> row) => new MPDeviceBackupNode(row, null, Backup, this);

        List<Dictionary<string, object>> Query(string sql, Dictionary<string, object> parameters)
        {
            var rtn = new List<Dictionary<string, object>>();
            if (DBPath == null) return rtn;
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                using (var cmd = new SQLiteCommand(sql, conn))
                {
                    foreach (var p in parameters ?? new Dictionary<string, object>())
                        cmd.Parameters.AddWithValue(p.Key, p.Value);
                    using (var reader = cmd.ExecuteReader())
                        while (reader.Read())
                            rtn.Add(reader.RowToDictionaryDT());
                }
            }
            return rtn;
        }
    }
}
