// Stand-in for the device library's device: a connected device folder (see DeviceManagers.cs for its layout).
// File calls name a service ("com.apple.afc" or "/" for Media, "com.apple.afc2" for Root, a bundle id for that app's
// container) and a device path inside it ("/a/b" or "a/b"); they do the work on the folder's files.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;

namespace IDeviceLibrary
{
    public class IDIDevice
    {
        const int TransferBlockSize = 256 * 1024;

        readonly IDIDeviceDelegate progressDelegate;
        readonly Dictionary<string, FileStream> openFiles = new Dictionary<string, FileStream>(StringComparer.Ordinal);
        Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        volatile bool cancelRequested;
        string folder;

        public IDIDevice(IDIDeviceDelegate deviceDelegate)
        {
            progressDelegate = deviceDelegate;
        }

        // MARK: --- Connection ---

        /// <summary>Connects to the device the event names: its folder must be there; its values are read from
        /// Device.info. With rereadValues, a device already connected reads its values again.</summary>
        public bool ConnectToPhone(ConnectEventArgs args, bool rereadValues)
        {
            if (args?.DeviceHandle == null || !Directory.Exists(args.DeviceHandle))
                return false;
            if (folder != null && !rereadValues && eventArgsContainDeviceHandle(args))
                return true;
            folder = args.DeviceHandle;
            values = ReadValues(Path.Combine(folder, "Device.info"));
            deviceUUID = Value("UniqueDeviceID") ?? Path.GetFileName(folder);
            deviceID = deviceUUID;
            deviceName = Value("DeviceName") ?? Path.GetFileName(folder);
            return true;
        }

        public bool eventArgsContainDeviceHandle(ConnectEventArgs args)
        {
            return folder != null && args?.DeviceHandle != null &&
                   string.Equals(Path.GetFullPath(folder), Path.GetFullPath(args.DeviceHandle), StringComparison.Ordinal);
        }

        /// <summary>Closes the files left open and ends the connection; file calls fail after it.</summary>
        public void Disconnect()
        {
            lock (openFiles)
            {
                foreach (var stream in openFiles.Values)
                    stream.Dispose();
                openFiles.Clear();
            }
            folder = null;
        }

        internal static Dictionary<string, string> ReadValues(string path)
        {
            var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (!File.Exists(path))
                return result;
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                int eq = line.IndexOf('=');
                if (line.StartsWith("#") || eq <= 0)
                    continue;
                result[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
            }
            return result;
        }

        internal string Value(string key) => values.TryGetValue(key, out string v) && v.Length > 0 ? v : null;

        internal string Folder => folder ?? throw new IOException("The device is not connected");

        // MARK: --- Values ---

        public string deviceName { get; private set; }
        public string deviceID { get; private set; }
        public string deviceUUID { get; private set; }

        public string CopyDeviceValue(string key) => Value(key);

        public bool DeviceHasPhone =>
            Value("PhoneNumber") != null || (Value("ProductType") ?? "").StartsWith("iPhone", StringComparison.OrdinalIgnoreCase);

        /// <summary>A device with a camera keeps its pictures in Media/DCIM.</summary>
        public bool DeviceHasCamera => Directory.Exists(Path.Combine(Folder, "Media", "DCIM"));

        /// <summary>Bytes the device holds: TotalDiskCapacity from Device.info, else the size of the disk the folder is on.</summary>
        public ulong getTotalDeviceCapacity()
        {
            if (ulong.TryParse(Value("TotalDiskCapacity"), NumberStyles.Integer, CultureInfo.InvariantCulture, out ulong total))
                return total;
            return (ulong)(HostDrive()?.TotalSize ?? 0);
        }

        /// <summary>With TotalDiskCapacity set, what the device folder's files leave of it; else the free space of
        /// the disk the folder is on.</summary>
        public long getFreeDeviceCapacity()
        {
            if (ulong.TryParse(Value("TotalDiskCapacity"), NumberStyles.Integer, CultureInfo.InvariantCulture, out ulong total))
            {
                long used = new DirectoryInfo(Folder).EnumerateFiles("*", SearchOption.AllDirectories).Sum(f => f.Length);
                return Math.Max(0, (long)total - used);
            }
            return HostDrive()?.AvailableFreeSpace ?? 0;
        }

        DriveInfo HostDrive()
        {
            string full = Path.GetFullPath(Folder);
            return DriveInfo.GetDrives()
                .Where(d => d.IsReady && full.StartsWith(d.RootDirectory.FullName, StringComparison.Ordinal))
                .OrderByDescending(d => d.RootDirectory.FullName.Length)
                .FirstOrDefault();
        }

        /// <summary>The device's picture: DeviceImage.png in its folder, else a blank picture made for it.</summary>
        public Uri DeviceImageUri => new Uri(DeviceImagePath());

        internal string DeviceImagePath()
        {
            string own = Path.Combine(Folder, "DeviceImage.png");
            if (File.Exists(own))
                return own;
            string blank = Path.Combine(Path.GetTempPath(), "IDeviceLibrary", "blank-device.png");
            if (!File.Exists(blank))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(blank));
                using (var image = new Bitmap(64, 64))
                    image.Save(blank, ImageFormat.Png);
            }
            return blank;
        }

        // MARK: --- Apps ---

        internal IEnumerable<string> AppBundleIDs()
        {
            string apps = Path.Combine(Folder, "Apps");
            return Directory.Exists(apps) ? Directory.GetDirectories(apps).Select(Path.GetFileName).OrderBy(x => x, StringComparer.Ordinal) : Enumerable.Empty<string>();
        }

        internal DeviceAppData AppInfo(string bundleID)
        {
            var info = ReadValues(Path.Combine(Folder, "Apps", bundleID + ".info"));
            return new DeviceAppData(bundleID, info);
        }

        public Dictionary<string, IDDeviceApplicationInfo> AppBundles()
        {
            return AppBundleIDs().ToDictionary(id => id, id => (IDDeviceApplicationInfo)AppInfo(id));
        }

        /// <summary>The app's icon (Apps/&lt;bundle id&gt;.png) copied to this machine's cache; null when it has none.</summary>
        public string AppImageCachedPath(string service)
        {
            string icon = Path.Combine(Folder, "Apps", service + ".png");
            if (!File.Exists(icon))
                return null;
            string cached = Path.Combine(Path.GetTempPath(), "IDeviceLibrary", "AppIcons", deviceUUID, service + ".png");
            if (!File.Exists(cached) || File.GetLastWriteTimeUtc(cached) < File.GetLastWriteTimeUtc(icon))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(cached));
                File.Copy(icon, cached, true);
            }
            return cached;
        }

        // MARK: --- Paths ---

        internal string ServiceRoot(string service)
        {
            switch (service)
            {
                case "/":
                case "com.apple.afc":
                    return Path.Combine(Folder, "Media");
                case "com.apple.afc2":
                    return Path.Combine(Folder, "Root");
                default:
                    if (string.IsNullOrEmpty(service) || service.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || service == "." || service == "..")
                        throw new ArgumentException("No such service: " + service, nameof(service));
                    return Path.Combine(Folder, "Apps", service);
            }
        }

        /// <summary>The file on this machine behind a device path; a path that leads out of the service is refused.</summary>
        internal string LocalPath(string path, string service)
        {
            string root = Path.GetFullPath(ServiceRoot(service));
            string relative = (path ?? "").Replace('\\', '/').Trim('/').Replace('/', Path.DirectorySeparatorChar);
            string full = Path.GetFullPath(relative.Length == 0 ? root : Path.Combine(root, relative));
            if (full != root && !full.StartsWith(root + Path.DirectorySeparatorChar, StringComparison.Ordinal))
                throw new UnauthorizedAccessException("The path leads out of the service: " + path);
            return full;
        }

        public bool Exists(string path, string service)
        {
            string local = LocalPath(path, service);
            return File.Exists(local) || Directory.Exists(local);
        }

        public ulong FileSize(string path, string service)
        {
            var info = new FileInfo(LocalPath(path, service));
            return info.Exists ? (ulong)info.Length : 0;
        }

        /// <summary>The names in a folder; with filesOnly, only its files.</summary>
        public string[] GetContents(string path, string service, bool filesOnly)
        {
            var dir = new DirectoryInfo(LocalPath(path, service));
            if (!dir.Exists)
                return new string[0];
            var entries = filesOnly ? dir.GetFiles().Cast<FileSystemInfo>() : dir.GetFileSystemInfos();
            return entries.Select(e => e.Name).OrderBy(n => n, StringComparer.Ordinal).ToArray();
        }

        public bool CreateDirectory(string path, string service)
        {
            string local = LocalPath(path, service);
            if (File.Exists(local))
                return false;
            Directory.CreateDirectory(local);
            return true;
        }

        public bool Rename(string path, string newPath, string service)
        {
            string from = LocalPath(path, service), to = LocalPath(newPath, service);
            CloseLocal(from);
            if (Directory.Exists(from))
                Directory.Move(from, to);
            else if (File.Exists(from))
                File.Move(from, to);
            else
                return false;
            return true;
        }

        /// <summary>Deletes a file; a file that is not there counts as deleted unless mustExist.</summary>
        public bool DeleteFile(string path, string service, bool mustExist)
        {
            string local = LocalPath(path, service);
            CloseLocal(local);
            if (!File.Exists(local))
                return !mustExist;
            File.Delete(local);
            return true;
        }

        /// <summary>Deletes a folder. With fullDelete everything in it goes too, file by file (as the device
        /// can only remove empty folders); else only an empty folder is removed. recursive marks the calls made for
        /// the sub-folders; the root of a service is never removed by a caller's (non-recursive) call.</summary>
        public bool DeleteDirectory(string path, bool fullDelete, string service, bool recursive)
        {
            string local = LocalPath(path, service);
            if (!Directory.Exists(local))
                return false;
            if (!recursive && local == Path.GetFullPath(ServiceRoot(service)))
                return false;
            string devicePath = "/" + (path ?? "").Replace('\\', '/').Trim('/');
            if (fullDelete)
            {
                foreach (string file in Directory.GetFiles(local))
                    DeleteFile(devicePath.TrimEnd('/') + "/" + Path.GetFileName(file), service, false);
                foreach (string dir in Directory.GetDirectories(local))
                    DeleteDirectory(devicePath.TrimEnd('/') + "/" + Path.GetFileName(dir), true, service, true);
            }
            if (Directory.EnumerateFileSystemEntries(local).Any())
                return false;
            Directory.Delete(local);
            return true;
        }

        // MARK: --- Reads and writes ---

        // The device's open reference to a file (FileRef*) is its own handle, apart from the one the reads and
        // writes by path keep open: their positions are not shared.
        const string FileRefKey = "\0ref:";

        FileStream OpenLocal(string local, bool forWriting, string key = null)
        {
            key = key ?? local;
            lock (openFiles)
            {
                if (openFiles.TryGetValue(key, out FileStream stream))
                {
                    if (!forWriting || stream.CanWrite)
                        return stream;
                    stream.Dispose();
                    openFiles.Remove(key);
                }
                stream = forWriting
                    ? new FileStream(local, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite | FileShare.Delete)
                    : new FileStream(local, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete);
                openFiles[key] = stream;
                return stream;
            }
        }

        void CloseLocal(string local)
        {
            lock (openFiles)
            {
                foreach (string key in new[] { local, FileRefKey + local })
                {
                    if (openFiles.TryGetValue(key, out FileStream stream))
                    {
                        stream.Dispose();
                        openFiles.Remove(key);
                    }
                }
            }
        }

        /// <summary>Closes a file that reads or writes left open.</summary>
        public void CloseFile(string path, string service) => CloseLocal(LocalPath(path, service));

        /// <summary>Reads up to length bytes at offset into buffer; returns the bytes read. The file stays open
        /// for the next read unless autoClose.</summary>
        public int ReadBytesFromFile(string path, string service, long offset, int length, byte[] buffer, bool autoClose)
        {
            string local = LocalPath(path, service);
            int total = 0;
            lock (openFiles)
            {
                var stream = OpenLocal(local, false);
                stream.Position = offset;
                while (total < length)
                {
                    int read = stream.Read(buffer, total, length - total);
                    if (read == 0)
                        break;
                    total += read;
                }
                if (autoClose)
                    CloseLocal(local);
            }
            return total;
        }

        internal int FileRefRead(string path, string service, byte[] buffer, int count)
        {
            string local = LocalPath(path, service);
            lock (openFiles)
                return OpenLocal(local, false, FileRefKey + local).Read(buffer, 0, count);
        }

        internal void FileRefSeek(string path, string service, long offset)
        {
            string local = LocalPath(path, service);
            lock (openFiles)
                OpenLocal(local, false, FileRefKey + local).Position = offset;
        }

        /// <summary>Writes length bytes of data at offset (a file that is not there is made); returns the bytes
        /// written. The file stays open for the next write unless autoClose.</summary>
        public long WriteBytesToFile(string path, string service, long offset, int length, byte[] data, bool autoClose)
        {
            string local = LocalPath(path, service);
            lock (openFiles)
            {
                var stream = OpenLocal(local, true);
                stream.Position = offset;
                stream.Write(data, 0, length);
                stream.Flush();
                if (autoClose)
                    CloseLocal(local);
            }
            return length;
        }

        // MARK: --- Copies ---

        /// <summary>Stops the copy in progress; it returns false and leaves no partial file.</summary>
        public void CancelTransfer() => cancelRequested = true;

        bool Copy(Stream from, Stream to, long length)
        {
            var buffer = new byte[TransferBlockSize];
            long done = 0;
            int read;
            while ((read = from.Read(buffer, 0, buffer.Length)) > 0)
            {
                if (cancelRequested)
                    return false;
                to.Write(buffer, 0, read);
                done += read;
                progressDelegate?.UpdateFileTransferProgress(length > 0 ? 100.0 * done / length : 100.0);
            }
            if (done == 0)
                progressDelegate?.UpdateFileTransferProgress(100.0);
            return true;
        }

        bool CopyFile(string from, string to)
        {
            bool done;
            using (var source = new FileStream(from, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
            using (var target = new FileStream(to, FileMode.Create, FileAccess.Write))
                done = Copy(source, target, source.Length);
            if (!done)
                File.Delete(to);
            return done;
        }

        bool CopyTree(string from, string to)
        {
            if (File.Exists(from))
                return CopyFile(from, to);
            if (!Directory.Exists(from))
                return false;
            Directory.CreateDirectory(to);
            foreach (string file in Directory.GetFiles(from))
                if (!CopyFile(file, Path.Combine(to, Path.GetFileName(file))))
                    return false;
            foreach (string dir in Directory.GetDirectories(from))
                if (!CopyTree(dir, Path.Combine(to, Path.GetFileName(dir))))
                    return false;
            return true;
        }

        /// <summary>Copies a device file (or folder, with what it holds) to a path on this machine.</summary>
        public bool CopyFromDeviceToComputer(string devicePath, string computerPath, string service)
        {
            cancelRequested = false;
            try
            {
                return CopyTree(LocalPath(devicePath, service), computerPath);
            }
            catch (IOException) { return false; }
            catch (UnauthorizedAccessException) { return false; }
        }

        /// <summary>Writes a device file's bytes into a stream.</summary>
        public bool CopyFromDeviceToComputer(string devicePath, Stream stream, string service)
        {
            cancelRequested = false;
            try
            {
                using (var source = new FileStream(LocalPath(devicePath, service), FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                    return Copy(source, stream, source.Length);
            }
            catch (IOException) { return false; }
            catch (UnauthorizedAccessException) { return false; }
        }

        /// <summary>Copies a file (or folder, with what it holds) of this machine to a device path.</summary>
        public bool CopyFromComputerToDevice(string computerPath, string devicePath, string service)
        {
            cancelRequested = false;
            try
            {
                string target = LocalPath(devicePath, service);
                CloseLocal(target);
                return CopyTree(computerPath, target);
            }
            catch (IOException) { return false; }
            catch (UnauthorizedAccessException) { return false; }
        }
    }
}
