// Stand-in for the CallbackFS driver's storage side (mounting a virtual disk), which can't be had on this machine.
// No kernel driver is there to call the registered callbacks, so this class calls them itself, in the order the
// driver would: MountMedia calls OnMount, DeleteStorage calls OnUnmount, and the "user of the mounted disk" calls
// below (EnumerateDirectory, ReadFile, WriteFile) drive OnEnumerateDirectory/OnCloseEnumeration, OnGetFileInfo,
// OnOpenFile/OnCreateFile, OnReadFile/OnWriteFile, OnSetEndOfFile and OnCloseFile, so that a listing, a read and a
// write reach the mounted item. A mounted storage is found by its mounting point through MountedStorages.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace CallbackFS
{
    public enum CbFsNotifyFileAction
    {
        fanAdded = 1,
        fanRemoved = 2,
        fanModified = 3
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct CBFS_LARGE_INTEGER
    {
        public long QuadPart;
    }

    /// <summary>The file or directory a callback is about; FileName is the path inside the disk ("\dir\file").</summary>
    public class CbFsFileInfo
    {
        public string FileName { get; }
        public CbFsFileInfo(string fileName) { FileName = fileName; }
    }

    public delegate void CbFsMountEvent(CallbackFileSystem Sender);
    public delegate void CbFsUnmountEvent(CallbackFileSystem Sender);
    public delegate void CbFsGetVolumeSizeEvent(CallbackFileSystem Sender, ref long TotalNumberOfSectors, ref long NumberOfFreeSectors);
    public delegate void CbFsGetVolumeLabelEvent(CallbackFileSystem Sender, ref string VolumeLabel);
    public delegate void CbFsSetVolumeLabelEvent(CallbackFileSystem Sender, string VolumeLabel);
    public delegate void CbFsGetVolumeIdEvent(CallbackFileSystem Sender, ref uint VolumeID);
    public delegate void CbFsOpenVolumeEvent(CallbackFileSystem Sender);
    public delegate void CbFsCloseVolumeEvent(CallbackFileSystem Sender);
    public delegate void CbFsCreateFileEvent(CallbackFileSystem Sender, string FileName, uint DesiredAccess, uint FileAttributes, uint ShareMode, ref IntPtr FileHandleContext);
    public delegate void CbFsOpenFileEvent(CallbackFileSystem Sender, string FileName, uint DesiredAccess, uint ShareMode, ref IntPtr FileHandleContext);
    public delegate void CbFsCloseFileEvent(CallbackFileSystem Sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext);
    public delegate void CbFsGetFileInfoEvent(CallbackFileSystem Sender, string FileName, ref bool FileExists, ref DateTime CreationTime, ref DateTime LastAccessTime, ref DateTime LastWriteTime, ref long EndOfFile, ref long AllocationSize, ref CBFS_LARGE_INTEGER FileId, ref uint FileAttributes, ref string LongFileName, ref ushort LongFileNameLength);
    public delegate void CbFsEnumerateDirectoryEvent(CallbackFileSystem Sender, CbFsFileInfo DirectoryInfo, ref IntPtr EnumerationContext, string Mask, int Index, bool Restart, ref bool FileFound, ref string FileName, ref ushort FileNameLength, ref string ShortFileName, ref byte ShortFileNameLength, ref DateTime CreationTime, ref DateTime LastAccessTime, ref DateTime LastWriteTime, ref long EndOfFile, ref long AllocationSize, ref CBFS_LARGE_INTEGER FileId, ref uint FileAttributes);
    public delegate void CbFsCloseEnumerationEvent(CallbackFileSystem Sender, CbFsFileInfo DirectoryInfo, IntPtr EnumerationContext);
    public delegate void CbFsSetAllocationSizeEvent(CallbackFileSystem Sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext, long AllocationSize);
    public delegate void CbFsSetEndOfFileEvent(CallbackFileSystem Sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext, long EndOfFile);
    public delegate void CbFsSetFileAttributesEvent(CallbackFileSystem Sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext, DateTime CreationTime, DateTime LastAccessTime, DateTime LastWriteTime, uint Attributes);
    public delegate void CbFsCanFileBeDeletedEvent(CallbackFileSystem Sender, CbFsFileInfo FileInfo, ref bool CanBeDeleted);
    public delegate void CbFsDeleteFileEvent(CallbackFileSystem Sender, CbFsFileInfo FileInfo);
    public delegate void CbFsRenameOrMoveFileEvent(CallbackFileSystem Sender, CbFsFileInfo FileInfo, string NewFileName);
    public delegate void CbFsReadFileEvent(CallbackFileSystem Sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext, long Position, byte[] Buffer, int BytesToRead, ref int BytesRead);
    public delegate void CbFsWriteFileEvent(CallbackFileSystem Sender, CbFsFileInfo FileInfo, IntPtr FileHandleContext, long Position, byte[] Buffer, int BytesToWrite, ref int BytesWritten);
    public delegate void CbFsIsDirectoryEmptyEvent(CallbackFileSystem Sender, string FileName, ref bool IsEmpty);
    public delegate void CbFsStorageEjectedEvent(CallbackFileSystem Sender);

    public partial class CallbackFileSystem
    {
        const uint GENERIC_READ = 0x80000000, GENERIC_WRITE = 0x40000000, FILE_SHARE_READ = 1, FILE_ATTRIBUTE_NORMAL = 0x80;
        const int TransferBlockSize = 64 * 1024;

        static readonly ConcurrentDictionary<string, CallbackFileSystem> mounted =
            new ConcurrentDictionary<string, CallbackFileSystem>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Mounted storages by mounting point (e.g. "E:"), where a user of this machine reaches a mounted disk.</summary>
        public static IReadOnlyDictionary<string, CallbackFileSystem> MountedStorages => mounted;

        static string registrationKey;

        /// <summary>The component's licence key; the stand-in keeps it and asks nothing of it.</summary>
        public static void SetRegistrationKey(string key) { registrationKey = key; }

        readonly List<string> mountingPoints = new List<string>();
        bool storageCreated, mediaMounted;

        /// <summary>
        /// This is not used: every callback runs on the thread calling this class's methods,
        /// whereas the driver calls callbacks from its own worker threads.
        /// </summary>
        public int ThreadPoolSize { get; set; } = 1;
        public ushort SectorSize { get; } = 512;

        public CbFsMountEvent OnMount;
        public CbFsUnmountEvent OnUnmount;
        public CbFsGetVolumeSizeEvent OnGetVolumeSize;
        public CbFsGetVolumeLabelEvent OnGetVolumeLabel;
        public CbFsSetVolumeLabelEvent OnSetVolumeLabel;
        public CbFsGetVolumeIdEvent OnGetVolumeId;
        public CbFsOpenVolumeEvent OnOpenVolume;
        public CbFsCloseVolumeEvent OnCloseVolume;
        public CbFsCreateFileEvent OnCreateFile;
        public CbFsOpenFileEvent OnOpenFile;
        public CbFsCloseFileEvent OnCloseFile;
        public CbFsGetFileInfoEvent OnGetFileInfo;
        public CbFsEnumerateDirectoryEvent OnEnumerateDirectory;
        public CbFsCloseEnumerationEvent OnCloseEnumeration;
        public CbFsSetAllocationSizeEvent OnSetAllocationSize;
        public CbFsSetEndOfFileEvent OnSetEndOfFile;
        public CbFsSetFileAttributesEvent OnSetFileAttributes;
        public CbFsCanFileBeDeletedEvent OnCanFileBeDeleted;
        public CbFsDeleteFileEvent OnDeleteFile;
        public CbFsRenameOrMoveFileEvent OnRenameOrMoveFile;
        public CbFsReadFileEvent OnReadFile;
        public CbFsWriteFileEvent OnWriteFile;
        public CbFsIsDirectoryEmptyEvent OnIsDirectoryEmpty;
        public CbFsStorageEjectedEvent OnStorageEjected;

        public void CreateStorage()
        {
            if (storageCreated)
                throw new ECBFSError("The storage has already been created", 183);
            storageCreated = true;
        }

        public void AddMountingPoint(string mountingPoint)
        {
            if (!storageCreated)
                throw new ECBFSError("The storage has not been created", 21);
            if (mounted.ContainsKey(mountingPoint) || mountingPoints.Contains(mountingPoint))
                throw new ECBFSError("The mounting point " + mountingPoint + " is in use", 85);
            mountingPoints.Add(mountingPoint);
            if (mediaMounted)
                mounted[mountingPoint] = this;
        }

        /// <summary>Mounts the media: the driver's OnMount callback runs, then the mounting points lead here.</summary>
        public void MountMedia(int timeout)
        {
            // timeout is ignored: OnMount runs at once on the calling thread, and the mounting
            // points reach this storage through MountedStorages only after it returns.
            if (!storageCreated)
                throw new ECBFSError("The storage has not been created", 21);
            if (mediaMounted)
                throw new ECBFSError("The media is already mounted", 170);
            if (OnMount == null || OnGetFileInfo == null || OnEnumerateDirectory == null || OnReadFile == null)
                throw new ECBFSError("Required callbacks are not set", 87);
            OnMount(this);
            mediaMounted = true;
            foreach (string point in mountingPoints)
                mounted[point] = this;
        }

        /// <summary>Unmounts the media (OnUnmount runs) and removes the mounting points and the storage.</summary>
        public void DeleteStorage(bool forceUnmount)
        {
            // forceUnmount is ignored because no open files are tracked here, so unmounting always
            // goes ahead; OnUnmount runs only after the mounting points have left MountedStorages.
            if (!storageCreated)
                return;
            foreach (string point in mountingPoints)
                mounted.TryRemove(point, out _);
            mountingPoints.Clear();
            if (mediaMounted)
            {
                mediaMounted = false;
                OnUnmount?.Invoke(this);
            }
            storageCreated = false;
        }

        /// <summary>Tells the system that a directory's contents changed; false when the media is not mounted.</summary>
        public bool NotifyDirectoryChange(string FileName, CbFsNotifyFileAction Action, bool Wait)
        {
            // Nothing is sent to the system: Action and Wait are ignored, and the result only says
            // whether the media is mounted and a name was given.
            return mediaMounted && !string.IsNullOrEmpty(FileName);
        }

        static string DiskPath(string path)
        {
            // This is a disk-user helper: null becomes the root "\", and a path such as
            // "docs/a.txt" becomes "\docs\a.txt", the form callbacks receive.
            path = (path ?? "").Replace('/', '\\');
            return path.StartsWith("\\") ? path : "\\" + path;
        }

        void RequireMounted()
        {
            if (!mediaMounted)
                throw new ECBFSError("The media is not mounted", 21);
        }

        /// <summary>Lists a directory of the mounted disk as the system would: OnEnumerateDirectory until no more
        /// entries, then OnCloseEnumeration. Returns the entry names.</summary>
        public List<string> EnumerateDirectory(string directoryName, string mask = "*")
        {
            RequireMounted();
            var dir = new CbFsFileInfo(DiskPath(directoryName));
            var names = new List<string>();
            IntPtr context = IntPtr.Zero;
            try
            {
                // Restart is true only on the first call, and the loop ends at the first call that
                // leaves FileFound false. OnCloseEnumeration gets whatever context the callback
                // stored, even if a call throws.
                for (int index = 0; ; index++)
                {
                    bool found = false;
                    string name = null, shortName = null;
                    ushort nameLength = 0;
                    byte shortNameLength = 0;
                    DateTime created = DateTime.MinValue, accessed = DateTime.MinValue, written = DateTime.MinValue;
                    long endOfFile = 0, allocation = 0;
                    var fileId = new CBFS_LARGE_INTEGER();
                    uint attributes = 0;
                    OnEnumerateDirectory(this, dir, ref context, mask, index, index == 0, ref found, ref name, ref nameLength,
                        ref shortName, ref shortNameLength, ref created, ref accessed, ref written, ref endOfFile,
                        ref allocation, ref fileId, ref attributes);
                    if (!found)
                        break;
                    names.Add(name);
                }
            }
            finally
            {
                OnCloseEnumeration?.Invoke(this, dir, context);
            }
            return names;
        }

        bool GetFileInfo(string fileName, out long size)
        {
            bool exists = false;
            DateTime created = DateTime.MinValue, accessed = DateTime.MinValue, written = DateTime.MinValue;
            long endOfFile = 0, allocation = 0;
            var fileId = new CBFS_LARGE_INTEGER();
            uint attributes = 0;
            string longName = null;
            ushort longNameLength = 0;
            OnGetFileInfo(this, fileName, ref exists, ref created, ref accessed, ref written, ref endOfFile, ref allocation,
                ref fileId, ref attributes, ref longName, ref longNameLength);
            size = endOfFile;
            return exists;
        }

        /// <summary>Reads a whole file of the mounted disk as the system would: OnGetFileInfo for its size, OnOpenFile,
        /// OnReadFile block by block, OnCloseFile.</summary>
        public byte[] ReadFile(string fileName)
        {
            RequireMounted();
            fileName = DiskPath(fileName);
            if (!GetFileInfo(fileName, out long size))
                throw new ECBFSError("File not found: " + fileName, 2);
            var info = new CbFsFileInfo(fileName);
            IntPtr handle = IntPtr.Zero;
            OnOpenFile?.Invoke(this, fileName, GENERIC_READ, FILE_SHARE_READ, ref handle);
            var data = new byte[size];
            try
            {
                long position = 0;
                while (position < size)
                {
                    // Blocks are at most 64 KiB, so a 150000-byte file is asked for as 65536,
                    // 65536 and 18928 bytes. A callback reporting more than it was asked for
                    // counts only as much as asked.
                    int wanted = (int)Math.Min(TransferBlockSize, size - position);
                    var buffer = new byte[wanted];
                    int read = 0;
                    OnReadFile(this, info, handle, position, buffer, wanted, ref read);
                    if (read <= 0)
                        break;
                    Array.Copy(buffer, 0, data, position, Math.Min(read, wanted));
                    position += Math.Min(read, wanted);
                }
                // A zero-byte read ends early and the result is cut to what arrived, so an
                // OnReadFile that stops at 100000 of 150000 bytes yields 100000 bytes.
                if (position < size)
                    Array.Resize(ref data, (int)position);
            }
            finally
            {
                OnCloseFile?.Invoke(this, info, handle);
            }
            return data;
        }

        /// <summary>Writes a whole file to the mounted disk as the system would: OnCreateFile for a new file (OnOpenFile
        /// for an existing one), OnWriteFile block by block, OnSetEndOfFile, OnCloseFile. Returns the bytes written.</summary>
        public long WriteFile(string fileName, byte[] data)
        {
            RequireMounted();
            fileName = DiskPath(fileName);
            var info = new CbFsFileInfo(fileName);
            IntPtr handle = IntPtr.Zero;
            if (GetFileInfo(fileName, out _))
                OnOpenFile?.Invoke(this, fileName, GENERIC_READ | GENERIC_WRITE, FILE_SHARE_READ, ref handle);
            else if (OnCreateFile != null)
                OnCreateFile(this, fileName, GENERIC_READ | GENERIC_WRITE, FILE_ATTRIBUTE_NORMAL, FILE_SHARE_READ, ref handle);
            else
                throw new ECBFSError("The disk can't create files", 5);
            long position = 0;
            try
            {
                while (position < data.Length)
                {
                    int count = (int)Math.Min(TransferBlockSize, data.Length - position);
                    var buffer = new byte[count];
                    Array.Copy(data, position, buffer, 0, count);
                    int written = 0;
                    OnWriteFile?.Invoke(this, info, handle, position, buffer, count, ref written);
                    if (written <= 0)
                        break;
                    position += written;
                }
                OnSetEndOfFile?.Invoke(this, info, handle, position);
            }
            finally
            {
                OnCloseFile?.Invoke(this, info, handle);
            }
            return position;
        }
    }
}
