using System;
using System.IO;
using System.Reflection;
using Xunit;

namespace Tests
{
    // Both programs change process-wide state (environment, console): run their tests one at a time.
    [Collection("console programs")]
    public class ConsoleProgramsTests
    {
        internal static string RepoRoot()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!Directory.Exists(Path.Combine(dir.FullName, "stubs")))
                dir = dir.Parent;
            return dir.FullName;
        }

        static string RunMain(string assemblyName)
        {
            var output = new StringWriter();
            var saved = Console.Out;
            Console.SetOut(output);
            try { Assembly.Load(assemblyName).EntryPoint.Invoke(null, new object[] { new string[0] }); }
            finally { Console.SetOut(saved); }
            return output.ToString();
        }

        const string Guid = "7FD8B0C1-CDDA-4B4D-A577-B2E3570EA3A3";

        static string DriverState(string state)
        {
            string dir = Path.Combine(Path.GetTempPath(), "cbfs-" + System.Guid.NewGuid());
            Directory.CreateDirectory(dir);
            if (state != null)
                File.WriteAllText(Path.Combine(dir, Guid + ".state"), state);
            Environment.SetEnvironmentVariable("CALLBACKFS_STATE_DIR", dir);
            return dir;
        }

        [Fact]
        public void CBFSUninstall_RemovesStoppedDriver_AndKeepsRunningOneUntilReboot()
        {
            DriverState("installed=1\nversionHigh=0x00050002\nversionLow=0x00640011\nserviceState=1\n");
            Assert.Equal("Driver not installed", RunMain("CBFSUninstall").Trim());

            DriverState("installed=1\nversionHigh=0x00050002\nversionLow=0x00640011\nserviceState=4\n");
            Assert.Equal("Driver (ver 5.2.100.17) installed, service is stopping", RunMain("CBFSUninstall").Trim());

            DriverState(null);
            Assert.Equal("Driver not installed", RunMain("CBFSUninstall").Trim());
        }

        [Fact]
        public void CBFSUninstall_PrintsDriverError()
        {
            DriverState("installed=yes\n");
            Assert.Contains("ECBFSError: Invalid driver state value installed=yes", RunMain("CBFSUninstall"));
        }

        [Fact]
        public void QuickTimeInstaller_ExtractsInstallsAndCleansUp()
        {
            string commonApp = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            string installer = Path.Combine(commonApp, "QuickTimeInstaller.exe");
            string log = Path.Combine(Path.GetTempPath(), "msiexec-" + System.Guid.NewGuid() + ".log");
            Environment.SetEnvironmentVariable("MSIEXEC_LOG", log);
            Environment.SetEnvironmentVariable("PATH", Path.Combine(RepoRoot(), "stubs", "windows") + Path.PathSeparator + Environment.GetEnvironmentVariable("PATH"));

            if (File.Exists(installer))
                File.Delete(installer);
            RunMain("MPQuickTimeInstaller");
            Assert.False(File.Exists(log));

            File.WriteAllText(installer, "installer");
            RunMain("MPQuickTimeInstaller");
            Assert.Equal("install " + Path.Combine(commonApp, "QuickTime.msi") + " /qn DESKTOP_SHORTCUTS=NO", File.ReadAllText(log).Trim());
            foreach (string name in new[] { "QuickTimeInstaller.exe", "QuickTime.msi", "AppleSoftwareUpdate.msi", "AppleApplicationSupport.msi", "QuickTimeInstallerAdmin.exe" })
                Assert.False(File.Exists(Path.Combine(commonApp, name)), name);
        }
    }
}
