using System.Reflection;
using Xunit;

namespace iExplorer.Tests
{
    public class DeviceLibraryRouteTests
    {
        // App resolves "IDeviceLibrary" from these bytes (App.xaml.cs, AssemblyResolve).
        [Fact]
        public void EmbeddedDeviceLibraryLoadsAsTheDeviceLibrary()
        {
            var library = Assembly.Load(iExplorer.Properties.Resources.IDeviceLibrary);

            Assert.Equal("IDeviceLibrary", library.GetName().Name);
            Assert.NotNull(library.GetType("IDeviceLibrary.MobileDeviceManager"));
        }
    }
}
