using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using Xunit;

namespace iExplorer.Tests
{
    public class BackupBrowseTests
    {
        [Fact]
        public void BackupDomainsAndFoldersListFromItsManifest()
        {
            var backup = new SyntheticBackup();
            backup.WritePlist("Status.plist", new Dictionary<string, object> { { "BackupState", "new" } });
            using (var conn = new SQLiteConnection("Data Source=" + Path.Combine(backup.Location, "Manifest.db")))
            {
                conn.Open();
                using (var cmd = new SQLiteCommand("CREATE TABLE Files (fileID TEXT PRIMARY KEY, domain TEXT, relativePath TEXT, flags INTEGER, file BLOB);" +
                    "INSERT INTO Files VALUES ('a1', 'HomeDomain', 'Library', 2, NULL), ('a2', 'HomeDomain', 'Library/SMS', 2, NULL)," +
                    "('a3', 'HomeDomain', 'Library/SMS/sms.db', 1, @file), ('a4', 'CameraRollDomain', '', 2, NULL), ('a5', 'CameraRollDomain', 'Media', 2, NULL);", conn))
                {
                    // The file's properties: a keyed archive whose root holds its size.
                    cmd.Parameters.AddWithValue("@file", SyntheticBackup.BinaryPlist(new Dictionary<string, object> {
                        { "$archiver", "NSKeyedArchiver" }, { "$top", new Dictionary<string, object> { { "root", new SyntheticBackup.Uid(1) } } },
                        { "$objects", new List<object> { "$null", new Dictionary<string, object> { { "Size", 5 } } } } }));
                    cmd.ExecuteNonQuery();
                }
            }

            var device = new MPDeviceBackup("0123456789abcdef0123456789abcdef01234567", backup.Location, true, false);

            // HomeDomain has no row of its own: a folder node stands for it.
            Assert.Equal(new[] { "CameraRollDomain", "HomeDomain" }, device.DomainRoots.Select(d => d.DomainName));
            var library = device.DomainRoots[1].Children.Single();
            Assert.Equal("Library", library.Name);
            var sms = library.Children.Single();
            Assert.True(sms.isDir);
            var db = sms.Children.Single();
            Assert.Equal("sms.db", db.Name);
            Assert.False(db.isDir);
            Assert.Equal(5, db.fileSize);
            // Manifest.db files lie under the first two characters of their fileID.
            Assert.Equal(Path.Combine(backup.Location, "a3", "a3"), db.CachedPath);
        }
    }
}
