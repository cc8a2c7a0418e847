/*
 * Silently installs QuickTime from an installer placed in the machine-wide application data
 * folder, then removes the files it used. Main exits at once if that installer is absent;
 * otherwise it extracts the installer into the same folder, installs the extracted QuickTime.msi
 * with msiexec, and deletes the installer and extracted files. Each process is waited on, so
 * extraction finishes before msiexec runs.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
namespace MPQuickTimeInstaller
{
    class Program
    {
        private const string QUICKTIME_INSTALLER_NAME = "QuickTimeInstaller.exe";
        static void Main(string[] args)
        {
            bool isPresent = false;
            string commonApp = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
            string quickTimeInstallerPath = Path.Combine(commonApp, QUICKTIME_INSTALLER_NAME);
            System.Threading.Thread.Sleep(1000);
            if (File.Exists(quickTimeInstallerPath))
            {
                isPresent = true;
            }
            if (!isPresent)
            {
                return;
            }
            // start /wait keeps cmd alive until the installer exits, so waiting on cmd covers the
            // installer; the empty quoted title stops start from taking the quoted path as a
            // window title.
            ProcessStartInfo quicktimeEXEInfo = new ProcessStartInfo("cmd.exe", String.Format("/c start \"\" /MIN /wait \"{0}\" /extract \"{1}\"", quickTimeInstallerPath,commonApp))
            {
                WindowStyle = ProcessWindowStyle.Hidden
            };
            Process quicktimeEXEProcess = Process.Start(quicktimeEXEInfo);
            quicktimeEXEProcess.WaitForExit();
            string quicktimeMSI = Path.Combine(commonApp, "QuickTime.msi");
            // These two packages are extracted alongside QuickTime.msi but only deleted here,
            // never installed.
            string softwareUpdateMSI = Path.Combine(commonApp, "AppleSoftwareUpdate.msi");
            string appSupportMSI = Path.Combine(commonApp, "AppleApplicationSupport.msi");
            string adminEXE = Path.Combine(commonApp, "QuickTimeInstallerAdmin.exe");

            // /qn installs with no user interface, and DESKTOP_SHORTCUTS=NO is passed to the
            // package as a property.
            ProcessStartInfo quicktimeMSIInfo = new ProcessStartInfo("cmd.exe", String.Format("/c start \"\" /MIN /wait msiexec.exe /i \"{0}\" /qn DESKTOP_SHORTCUTS=NO", quicktimeMSI))
            {
                WindowStyle = ProcessWindowStyle.Hidden
            };
            Process quicktimeMSIProcess = Process.Start(quicktimeMSIInfo);
            quicktimeMSIProcess.WaitForExit();

            //clean up
            if (File.Exists(quickTimeInstallerPath))
            {
                File.Delete(quickTimeInstallerPath);
            }
            if (File.Exists(quicktimeMSI))
            {
                File.Delete(quicktimeMSI);
            }
            if (File.Exists(softwareUpdateMSI))
            {
                File.Delete(softwareUpdateMSI);
            }
            if (File.Exists(appSupportMSI))
            {
                File.Delete(appSupportMSI);
            }
            if (File.Exists(adminEXE))
            {
                File.Delete(adminEXE);
            }
        }
    }
}
