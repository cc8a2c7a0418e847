/*
 * Runs the bundled CBFSInstall.exe from the CBFSInstaller folder beside the application, with
 * elevation. It blocks until the installer exits and throws when the installer's exit code is
 * nonzero.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace iExplorer.Disk_Mounting
{
    class CBFSInstaller
    {
        public static void Install()
        {
            var startInfo = new ProcessStartInfo();
            startInfo.UseShellExecute = true;
            // The "runas" verb only takes effect with UseShellExecute set to true, and it makes
            // Windows ask for elevation.
            startInfo.Verb = "runas";
            startInfo.WorkingDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CBFSInstaller");
            startInfo.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CBFSInstaller", "CBFSInstall.exe");

            var process = new Process();
            process.StartInfo = startInfo;
            process.Start();
            // This blocks the calling thread until the installer finishes. ExitCode can only be
            // read after the process has exited.
            process.WaitForExit();
            if (process.ExitCode != 0)
                throw new Exception(string.Format("Failed to install CBFS with error {0}", process.ExitCode));
        }
    }
}
