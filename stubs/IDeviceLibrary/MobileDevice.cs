// Stand-in for the device library's newer device API: MobileDevice (the device folder, with service objects),
// its services (AFCService) and their files (DeviceFile), and the apps' values. See DeviceManagers.cs.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;

namespace IDeviceLibrary
{
    public class MobileDevice : IDIDevice
    {
        public readonly AFCService ServiceAFC;

        internal MobileDevice(IDIDeviceDelegate deviceDelegate) : base(deviceDelegate)
        {
            ServiceAFC = new AFCService(this, "com.apple.afc");
        }

        public string get_deviceName() => deviceName;

        public string get_deviceUUID() => deviceUUID;

        public string GetDeviceValue(string key) => Value(key);

        /// <summary>The iOS version (ProductVersion), or null when the device does not tell it.</summary>
        public Version ProductVersion
        {
            get
            {
                string text = Value("ProductVersion");
                if (text != null && !text.Contains("."))
                    text += ".0";
                return Version.TryParse(text, out Version version) ? version : null;
            }
        }

        public ulong TotalDeviceCapacity => getTotalDeviceCapacity();

        /// <summary>A jailbroken device serves its whole file system (the Root folder).</summary>
        public bool get_AFC2IsAvailable() => Directory.Exists(ServiceRoot("com.apple.afc2"));

        public AFCService get_ServiceAFC() => ServiceAFC;

        public AFCService get_ServiceAFC2()
        {
            if (!get_AFC2IsAvailable())
                throw new IOException("The device has no com.apple.afc2 service");
            return new AFCService(this, "com.apple.afc2");
        }

        /// <summary>An app's container, by the app's bundle id.</summary>
        public AFCService ServiceWithName(string name)
        {
            if (!Directory.Exists(ServiceRoot(name)))
                throw new IOException("The device has no service " + name);
            return new AFCService(this, name);
        }

        public Bitmap get_DeviceImage()
        {
            using (var stream = new MemoryStream(File.ReadAllBytes(DeviceImagePath())))
            using (var image = Image.FromStream(stream))
                return new Bitmap(image);
        }

        /// <summary>The apps LoadAppBundles found, by bundle id; null before it runs.</summary>
        public Dictionary<string, DeviceAppData> AppData { get; private set; }

        public void LoadAppBundles()
        {
            AppData = AppBundleIDs().ToDictionary(id => id, AppInfo);
        }

        /// <summary>Ends the connection; with cancelTransfers a copy in progress is stopped first.</summary>
        public void DeviceDisconnect(bool cancelTransfers)
        {
            if (cancelTransfers)
                CancelTransfer();
            Disconnect();
        }
    }

    /// <summary>A file service of the device: Media, Root or an app's container.</summary>
    public class AFCService
    {
        internal AFCService(MobileDevice device, string name)
        {
            Device = device;
            Name = name;
        }

        internal MobileDevice Device { get; }

        public string Name { get; }

        public DeviceFile GetDeviceFile(string path) => new DeviceFile(Device, path, Name);

        public bool CopyToComputer(string devicePath, string computerPath) =>
            Device.CopyFromDeviceToComputer(devicePath, computerPath, Name);
    }

    /// <summary>A path of a service, asked of the device each time.</summary>
    public class DeviceFile : IDPathInfo
    {
        internal DeviceFile(IDIDevice device, string path, string service) : base(device, path, service) { }

        public ulong FileSize => Device.FileSize(FullPath, Service);

        public new bool Exists() => Device.Exists(FullPath, Service);

        /// <summary>The names of what the folder holds.</summary>
        public IEnumerable<string> GetChildPaths() => Device.GetContents(FullPath, Service, false);

        public byte[] ReadBytes(ulong offset, ulong length, bool autoClose)
        {
            var buffer = new byte[length];
            int read = Device.ReadBytesFromFile(FullPath, Service, (long)offset, (int)length, buffer, autoClose);
            if (read < buffer.Length)
                Array.Resize(ref buffer, read);
            return buffer;
        }

        public string FileName => Filename;

        /// <summary>Reads up to count bytes at the position of the device's open reference to the file (opened
        /// at its start) into buffer and moves that position past them; every DeviceFile of the path shares it.</summary>
        public uint FileRefRead(byte[] buffer, uint count) => (uint)Device.FileRefRead(FullPath, Service, buffer, (int)count);

        /// <summary>Moves the position of the device's open reference to the file (opening it).</summary>
        public void FileRefSeek(long offset, OpenMode mode) => Device.FileRefSeek(FullPath, Service, offset);

        public void FileRefClose() => Device.CloseFile(FullPath, Service);
    }

    /// <summary>How a device file is opened.</summary>
    public enum OpenMode { Read, Write, ReadWrite }

    public class IDDeviceApplicationInfo
    {
        internal IDDeviceApplicationInfo(string bundleID, Dictionary<string, string> values)
        {
            DisplayName = values.TryGetValue("DisplayName", out string name) ? name : bundleID;
        }

        public string DisplayName { get; }
    }

    /// <summary>An app's values from Apps/&lt;bundle id&gt;.info: a user app unless ApplicationType=System.</summary>
    public class DeviceAppData : IDDeviceApplicationInfo
    {
        internal DeviceAppData(string bundleID, Dictionary<string, string> values) : base(bundleID, values)
        {
            IsAppTypeUser = !(values.TryGetValue("ApplicationType", out string type) && string.Equals(type, "System", StringComparison.OrdinalIgnoreCase));
            FileSharingEnabled = Flag(values, "FileSharingEnabled");
            IsRestricted = Flag(values, "Restricted");
        }

        static bool Flag(Dictionary<string, string> values, string key) =>
            values.TryGetValue(key, out string text) && (text == "1" || string.Equals(text, "true", StringComparison.OrdinalIgnoreCase));

        public bool IsAppTypeUser { get; }
        public bool FileSharingEnabled { get; }
        public bool IsRestricted { get; }
    }
}
