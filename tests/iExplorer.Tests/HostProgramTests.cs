using System;
using System.IO;
using System.Linq;
using Xunit;

namespace iExplorer.Tests
{
    /// <summary>
    /// The host program the C# program starts to make a backup (the backup tool), run through the program's
    /// own calls: its stand-in is copied beside the program by its build.
    /// </summary>
    public class HostProgramTests
    {
        static string TempFolder() => Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ie-tests-" + Guid.NewGuid().ToString("N"))).FullName;

        [Fact]
        public void NewBackupOfTheDeviceIsListedByTheBackupReader()
        {
            const string id = "0123456789abcdef0123456789abcdef89abcdef";
            var temp = TempFolder();
            var device = Path.Combine(temp, "devices", "MyPhone");
            Directory.CreateDirectory(Path.Combine(device, "Media", "Recordings"));
            File.WriteAllText(Path.Combine(device, "Media", "Recordings", "Recordings.db"), "memo");
            File.WriteAllText(Path.Combine(device, "Device.info"), "UniqueDeviceID=" + id);
            var root = Directory.CreateDirectory(Path.Combine(temp, "backups")).FullName;
            Environment.SetEnvironmentVariable("IDEVICE_DEVICES_DIR", Path.Combine(temp, "devices"));

            var absent = new MPDeviceBackup("0123456789abcdef0123456789abcdef00000000", Path.Combine(root, "x"), true, false);
            var failed = absent.StartNewPerformBackupTask(root).Task;
            Assert.Contains("No device found", Assert.Throws<AggregateException>(() => failed.Wait()).InnerException.Message);

            // The backup item the run was started on reads the new backup.
            var backup = new MPDeviceBackup(id, Path.Combine(root, id), true, false);
            backup.StartNewPerformBackupTask(root).Wait();
            Assert.True(backup.BackupIsReady);
            var media = backup.DomainRoots.Single(d => d.DomainName == "MediaDomain");
            var db = media.Children.Single().Children.Single().Children.Single();
            Assert.Equal("Recordings.db", db.Name);
            Assert.Equal(4, db.fileSize);
            Assert.Equal("memo", File.ReadAllText(db.CachedPath));
        }

        [Fact]
        public void DeviceWithoutBackupIsOfferedOneMadeWhereNewBackupsGo()
        {
            const string id = "fedcba9876543210fedcba9876543210fedcba98";
            var temp = TempFolder();
            Directory.CreateDirectory(Path.Combine(temp, "devices", id, "Media"));
            Environment.SetEnvironmentVariable("IDEVICE_DEVICES_DIR", Path.Combine(temp, "devices"));
            var root = Directory.CreateDirectory(Path.Combine(temp, "backups")).FullName;
            Properties.Settings.Default.CreateNewBackupRootDirectory = root;
            try
            {
                // The device's backup item (IEBackupFSI) takes this; the Create Backup button starts it.
                var backup = MPDeviceBackup.GetBackup(id);
                Assert.Equal(BackupOverlayMode.CreateBackup, backup.OverlayMode);
                backup.StartNewPerformBackupTask(null).Wait();
                Assert.Equal(Path.Combine(root, id), backup.Location);
                Assert.True(backup.BackupIsReady);
            }
            finally { Properties.Settings.Default.CreateNewBackupRootDirectory = ""; }
        }
    }
}
