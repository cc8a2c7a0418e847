// Stand-in for the device library's path info: what a device path of a service was when it was asked for
// (see DeviceManagers.cs), and the library's helpers for device ("unix") paths.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace IDeviceLibrary
{
    public class IDPathInfo
    {
        public IDPathInfo(IDIDevice device, string path, string service)
        {
            Device = device;
            Service = service;
            FullPath = "/" + (path ?? "").Replace('\\', '/').Trim('/');
            Filename = FullPath == "/" ? "/" : FullPath.Substring(FullPath.LastIndexOf('/') + 1);
            string local = device.LocalPath(FullPath, service);
            if (Directory.Exists(local))
            {
                Exists = IsDirectory = true;
                DateModified = Directory.GetLastWriteTime(local);
            }
            else if (File.Exists(local))
            {
                Exists = true;
                FileLength = (ulong)new FileInfo(local).Length;
                DateModified = File.GetLastWriteTime(local);
            }
        }

        public IDIDevice Device { get; }
        public string Service { get; }
        public string FullPath { get; }
        public string Filename { get; }
        public bool Exists { get; }
        public bool IsDirectory { get; }
        public ulong FileLength { get; }
        public DateTime? DateModified { get; }

        /// <summary>What the folder holds now, folders and files.</summary>
        public List<IDPathInfo> Children =>
            IsDirectory
                ? Device.GetContents(FullPath, Service, false).Select(name => new IDPathInfo(Device, UnixPathCombine(FullPath, name), Service)).ToList()
                : new List<IDPathInfo>();

        /// <summary>The same path of the same service, as the same kind, size and date.</summary>
        public override bool Equals(object obj) =>
            obj is IDPathInfo other && other.Device == Device && other.Service == Service && other.FullPath == FullPath &&
            other.Exists == Exists && other.IsDirectory == IsDirectory && other.FileLength == FileLength &&
            other.DateModified == DateModified;

        public override int GetHashCode() => (Service + "|" + FullPath).GetHashCode();

        /// <summary>The extension with its dot (".plist"), or null when the name has none.</summary>
        public static string UnixGetPathExtension(string path)
        {
            if (path == null)
                return null;
            string name = path.Substring(path.LastIndexOf('/') + 1);
            int dot = name.LastIndexOf('.');
            return dot > 0 ? name.Substring(dot) : null;
        }

        public static string UnixPathCombine(string path1, string path2)
        {
            if (string.IsNullOrEmpty(path1))
                return path2;
            if (string.IsNullOrEmpty(path2))
                return path1;
            return path1.TrimEnd('/') + "/" + path2.TrimStart('/');
        }

        /// <summary>"/a/name.ext" with increment 2 gives "/a/name (2).ext".</summary>
        public static string UnixIncrementPathString(string path, int increment)
        {
            string extension = UnixGetPathExtension(path) ?? "";
            return path.Substring(0, path.Length - extension.Length) + " (" + increment + ")" + extension;
        }
    }
}
