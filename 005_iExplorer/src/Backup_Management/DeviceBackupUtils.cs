using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using iExplorer.Properties;

namespace iExplorer
{
    /// <summary>
    /// Where local backups are looked for and created (saved in the settings, edited in
    /// Preferences), and how a backup folder names its device.
    /// </summary>
    public class DeviceBackupUtils
    {
        public static DeviceBackupUtils SharedInstance { get; } = new DeviceBackupUtils();

        /// <summary>
        /// iTunes' own backup folder: Apple Computer\MobileSync\Backup in the roaming application data.
        /// </summary>
        public static string DefaultBackupDirectory =>
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Apple Computer", "MobileSync", "Backup");

        /// <summary>
        /// The folders whose device folders are loaded as backups: the saved list, or iTunes'
        /// folder while none is saved; the folder for new backups is always among them. A new list
        /// on each read: callers change it and assign it back.
        /// </summary>
        public List<string> DeviceBackupSearchPaths
        {
            get
            {
                var paths = Settings.Default.DeviceBackupSearchPaths?.Cast<string>().ToList() ?? new List<string>();
                if (paths.Count == 0) paths.Add(DefaultBackupDirectory);
                if (CreateNewBackupRootDirectory != null && !paths.Contains(CreateNewBackupRootDirectory))
                    paths.Add(CreateNewBackupRootDirectory);
                return paths;
            }
            set
            {
                var sc = new StringCollection();
                sc.AddRange((value ?? new List<string>()).Distinct().ToArray());
                Settings.Default.DeviceBackupSearchPaths = sc;
                Settings.Default.Save();
            }
        }

        /// <summary>
        /// The folder new backups are written to; null while none is chosen (the backup tool then
        /// uses iTunes' folder).
        /// </summary>
        public string CreateNewBackupRootDirectory
        {
            get => string.IsNullOrEmpty(Settings.Default.CreateNewBackupRootDirectory) ? null : Settings.Default.CreateNewBackupRootDirectory;
            set
            {
                Settings.Default.CreateNewBackupRootDirectory = value ?? "";
                Settings.Default.Save();
            }
        }

        /// <summary>
        /// Apple's backup tool, looked for in the common and program files folders (32-bit first);
        /// the last place tried when it is in none.
        /// </summary>
        public static string AppleMobileBackupExePath
        {
            get
            {
                var candidates = new[]
                {
                    Environment.SpecialFolder.CommonProgramFilesX86, Environment.SpecialFolder.CommonProgramFiles,
                    Environment.SpecialFolder.ProgramFilesX86, Environment.SpecialFolder.ProgramFiles
                }.Select(x => Path.Combine(Environment.GetFolderPath(x), "Apple", "Mobile Device Support", "AppleMobileBackup.exe")).ToList();
                return candidates.FirstOrDefault(File.Exists) ?? candidates.Last();
            }
        }

        /// <summary>
        /// A backup folder is named by its device's 40-character hex id, sometimes followed by more
        /// (e.g. a date); the id, or null for any other folder.
        /// </summary>
        public static string DeviceIDFromFullPath(string fullPath)
        {
            var name = Path.GetFileName(fullPath?.TrimEnd('/', '\\') ?? "");
            if (name.Length < 40) return null;
            var id = name.Substring(0, 40);
            return id.All(Uri.IsHexDigit) ? id : null;
        }
    }
}
