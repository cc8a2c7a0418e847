using System.Collections.Specialized;
using System.Linq;
using iExplorer.Disk_Mounting;
using iExplorer.Properties;
using Xunit;

namespace iExplorer.Tests
{
    // Mounting itself (DiskMount.MountFSI, the driver callbacks, a read through a mounted item) and
    // AutoDiskMount.LoadAutoMountItems/SetAutoMount need a FileSystemItem, which does not load under
    // Mono; what runs here is the free-mode quota and the stored auto-mount list.
    public class MountTests
    {
        // DiskMount and IEAutoMountItem hold a FileSystemItem field: laid out before any test
        // touches one (see MonoLoadOrder).
        [System.Runtime.CompilerServices.ModuleInitializer]
        internal static void LayOutMountClasses()
        {
            System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(DiskMount).TypeHandle);
            System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(IEAutoMountItem).TypeHandle);
        }

        [Fact]
        public void UnregisteredCopyIsRefusedOnceTheStoredFreeModeCountReachesTheQuota()
        {
            var before = DiskMount.FreeModeBytesTransferred;
            try
            {
                Assert.False(RegistrationManager.AppIsRegistered);
                Assert.Equal(150 * 1024 * 1024, DiskMount.FreeModeMaxBytes);

                DiskMount.FreeModeBytesTransferred = DiskMount.FreeModeMaxBytes - 1;
                Assert.False(DiskMount.HasExceededDemoByteUsage);
                DiskMount.FreeModeBytesTransferred += 1;
                Assert.True(DiskMount.HasExceededDemoByteUsage);
                // The count is kept in the settings, so a restart doesn't give the quota back.
                Assert.Equal((ulong)DiskMount.FreeModeMaxBytes, Settings.Default.DiskMountFreeModeByteCount);
            }
            finally
            {
                DiskMount.FreeModeBytesTransferred = before;
            }
        }

        [Fact]
        public void DiskMountingPageListsTheStoredAutoMountItemsAndRemovesOne()
        {
            var before = Settings.Default.AutoMountItems;
            try
            {
                Settings.Default.AutoMountItems = new StringCollection { "dev-1\t\\Media\\DCIM" };
                Assert.Equal(new[] { "dev-1" }, AutoDiskMount.AutoMountItemObjs.Select(x => x.DeviceID));

                // Mount as Disk's "Enable auto mounting" stores an entry while the page is up: the
                // page is told and lists it (the older list kept what it read first).
                int changes = 0;
                System.EventHandler onChange = (s, e) => changes++;
                AutoDiskMount.AutoMountItemObjsChanged += onChange;
                try
                {
                    AutoDiskMount.AutoMountItemStrings = AutoDiskMount.AutoMountItemStrings.Concat(new[] { "dev-2\t\\Media\\Books" }).ToList();
                }
                finally
                {
                    AutoDiskMount.AutoMountItemObjsChanged -= onChange;
                }
                Assert.Equal(1, changes);
                var items = AutoDiskMount.AutoMountItemObjs;
                Assert.Equal(new[] { "\\Media\\DCIM", "\\Media\\Books" }, items.Select(x => x.Path));

                // Remove in the page; a device that connects mounts what is left in the setting.
                items[0].RemoveAutomount();
                Assert.Equal(new[] { "dev-2\t\\Media\\Books" }, AutoDiskMount.AutoMountItemStrings);
            }
            finally
            {
                Settings.Default.AutoMountItems = before;
                Settings.Default.Save();
            }
        }
    }
}
