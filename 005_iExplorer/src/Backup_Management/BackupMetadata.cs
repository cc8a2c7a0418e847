using System;
using System.Collections.Generic;
using System.IO;
using iExplorer.PlistCS;

namespace iExplorer.Backup_Management
{
    /// <summary>
    /// What a backup folder says about itself: Info.plist (device name, phone number, product,
    /// iOS version, date) and Manifest.plist (encryption, keybag and manifest key). A missing or
    /// unreadable plist leaves its values null.
    /// </summary>
    public class BackupMetadata
    {
        public BackupMetadata(string location)
        {
            Location = location;
            InfoPlist = ReadPlist("Info.plist");
            ManifestPlist = ReadPlist("Manifest.plist");
        }

        public string Location { get; }

        public Dictionary<string, object> InfoPlist { get; }

        public Dictionary<string, object> ManifestPlist { get; }

        public bool IsEncrypted => ManifestPlist.ValueOrDefault("IsEncrypted") as bool? ?? false;

        public byte[] BackupKeybag => ManifestPlist.ValueOrDefault("BackupKeyBag") as byte[];

        /// <summary>
        /// Encrypted backups of iOS 10.2 and later: the key of Manifest.db (its protection class
        /// in the first 4 bytes, then the wrapped key).
        /// </summary>
        public byte[] ManifestKey => ManifestPlist.ValueOrDefault("ManifestKey") as byte[];

        public string DeviceName => InfoPlist.ValueOrDefault("Device Name") as string ?? InfoPlist.ValueOrDefault("Display Name") as string;

        public string PhoneNumber => InfoPlist.ValueOrDefault("Phone Number") as string;

        public string ProductName => InfoPlist.ValueOrDefault("Product Name") as string;

        public Version ProductVersion
            => Version.TryParse(InfoPlist.ValueOrDefault("Product Version") as string ?? "", out var v) ? v : null;

        /// <summary>
        /// The last backup date (local time).
        /// </summary>
        public DateTime? Date => (InfoPlist.ValueOrDefault("Last Backup Date") as DateTime?)?.ToLocalTime();

        Dictionary<string, object> ReadPlist(string name)
        {
            var path = Path.Combine(Location, name);
            try
            {
                return File.Exists(path) ? Plist.readPlist(path) as Dictionary<string, object> : null;
            }
            catch (Exception e) when (e is InvalidOperationException || e is IOException || e is FormatException)
            {
                return null;
            }
        }
    }
}
