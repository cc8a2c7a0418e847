// Stand-in for Delay's VirtualFileDataObject, a drag-and-drop data object for files whose contents
// are made only when a drop target asks for them (the Windows shell's virtual files), which isn't
// served here. A plain WPF data object: the file descriptors are offered as "FileGroupDescriptorW"
// and their contents, made on request, as "FileContents" (a MemoryStream for each descriptor, in
// order; none for a folder); other data under its format's name.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows;
using IDataObject = System.Windows.IDataObject;

namespace Delay
{
    public class VirtualFileDataObject : IDataObject
    {
        public const string FileGroupDescriptorFormat = "FileGroupDescriptorW";
        public const string FileContentsFormat = "FileContents";

        private readonly Action<VirtualFileDataObject> _startAction;
        private readonly Action<VirtualFileDataObject> _endAction;
        private readonly Dictionary<string, object> _data = new Dictionary<string, object>();
        private List<FileDescriptor> _files = new List<FileDescriptor>();

        /// <summary>startAction runs as the drag begins, endAction once it has ended (either may be null).</summary>
        public VirtualFileDataObject(Action<VirtualFileDataObject> startAction, Action<VirtualFileDataObject> endAction)
        {
            _startAction = startAction;
            _endAction = endAction;
        }

        /// <summary>The effect the drop target chose; null until the drag ends.</summary>
        public DragDropEffects? PerformedDropEffect { get; private set; }

        /// <summary>A file or folder offered to the drop target; a file's bytes come from StreamContents or StreamInterface.</summary>
        public class FileDescriptor
        {
            public string Name { get; set; }
            public long? Length { get; set; }
            public DateTime? ChangeTimeUtc { get; set; }
            public bool IsDirectory { get; set; }
            public Action<Stream> StreamContents { get; set; }
            public IStream StreamInterface { get; set; }
        }

        public void SetData(IEnumerable<FileDescriptor> fileDescriptors)
        {
            _files = fileDescriptors.ToList();
        }

        public void SetData(short dataFormat, IEnumerable<byte> data)
        {
            _data[DataFormats.GetDataFormat(dataFormat).Name] = new MemoryStream(data.ToArray());
        }

        /// <summary>Starts the drag from dragSource and waits for its end; returns the effect the target chose.</summary>
        public static DragDropEffects DoDragDrop(DependencyObject dragSource, VirtualFileDataObject dataObject, DragDropEffects allowedEffects)
        {
            dataObject._startAction?.Invoke(dataObject);
            DragDropEffects performed = DragDropEffects.None;
            try
            {
                performed = DragDrop.DoDragDrop(dragSource, dataObject, allowedEffects);
            }
            finally
            {
                dataObject.PerformedDropEffect = performed;
                dataObject._endAction?.Invoke(dataObject);
            }
            return performed;
        }

        private static MemoryStream ReadContents(FileDescriptor file)
        {
            var contents = new MemoryStream();
            if (file.StreamContents != null)
            {
                file.StreamContents(contents);
            }
            else if (file.StreamInterface != null)
            {
                var buffer = new byte[64 * 1024];
                IntPtr read = Marshal.AllocHGlobal(sizeof(int));
                try
                {
                    while (true)
                    {
                        file.StreamInterface.Read(buffer, buffer.Length, read);
                        int count = Marshal.ReadInt32(read);
                        if (count <= 0) break;
                        contents.Write(buffer, 0, count);
                    }
                }
                finally
                {
                    Marshal.FreeHGlobal(read);
                }
            }
            contents.Position = 0;
            return contents;
        }

        public object GetData(string format)
        {
            if (format == FileGroupDescriptorFormat) return _files.Count > 0 ? _files.AsReadOnly() : null;
            if (format == FileContentsFormat) return _files.Count > 0 ? _files.Select(f => f.IsDirectory ? null : ReadContents(f)).ToList() : null;
            return _data.TryGetValue(format, out var value) ? value : null;
        }

        public object GetData(Type format) => GetData(format.FullName);
        public object GetData(string format, bool autoConvert) => GetData(format);

        public bool GetDataPresent(string format) => GetFormats().Contains(format);
        public bool GetDataPresent(Type format) => GetDataPresent(format.FullName);
        public bool GetDataPresent(string format, bool autoConvert) => GetDataPresent(format);

        public string[] GetFormats()
        {
            var formats = _data.Keys.ToList();
            if (_files.Count > 0) formats.InsertRange(0, new[] { FileGroupDescriptorFormat, FileContentsFormat });
            return formats.ToArray();
        }

        public string[] GetFormats(bool autoConvert) => GetFormats();

        public void SetData(object data) => SetData(data.GetType(), data);
        public void SetData(string format, object data) => _data[format] = data;
        public void SetData(Type format, object data) => SetData(format.FullName, data);
        public void SetData(string format, object data, bool autoConvert) => SetData(format, data);
    }
}
