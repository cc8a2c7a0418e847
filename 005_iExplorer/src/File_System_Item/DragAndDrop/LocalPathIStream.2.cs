/*
 * Wraps a read-only FileStream on a local file as a COM IStream. Read and Seek forward to the
 * FileStream, and both report zero once canceled. Each Read raises DataRead with the byte count
 * and the new position. Close closes the file handle.
 */
using System;
using System.Runtime.InteropServices.ComTypes;
using System.IO;
using System.Runtime.InteropServices;

namespace iExplorer.File_System_Item.DragAndDrop
{
    class LocalPathIStream : ReadableIStream
    {
        private FileStream _fileStream;
        private string _itemName;

        public LocalPathIStream(IELocalFSI fsi) : base()
        {
            // Opened in the constructor and held until Close, so the file stays open for the whole
            // drag; construction throws if the file cannot be opened.
            _fileStream =
                new FileStream(fsi.FullLocalPath, FileMode.Open, FileAccess.Read);   //read only
            // The item's reported length takes precedence over the actual file size, and it is
            // what Stat and progress use.
            if (fsi.FileLength != null)
            {
                _fileLength = (long)fsi.FileLength.Value;
            }
            else
            {
                _fileLength = _fileStream.Length;
            }

            _itemName = System.IO.Path.GetFileName(fsi.FullLocalPath);
        }

        public LocalPathIStream(string path) : base()
        {
            _fileStream = new FileStream(path, FileMode.Open, FileAccess.Read);
            _fileLength = _fileStream.Length;
            _itemName = System.IO.Path.GetFileName(path);
        }

        #region ReadableIStream implementation

        public override string ItemName
        {
            get { return _itemName; }
        }

        public override void Close()
        {
            _fileStream.Close();
        }

        public override void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            if (IsCanceled)
            {
                Marshal.WriteInt32(pcbRead, 0);
                return;
            }

            // DataRead is raised even when the read returns 0 at end of file, so handlers may see
            // a final event with no bytes.
            int length = _fileStream.Read(pv, 0, cb);
            OnDataRead(new DataReadEventArgs(length, _fileStream.Position));
            Marshal.WriteInt32(pcbRead, length);
        }

        public override void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            if (IsCanceled)
            {
                Marshal.WriteInt64(plibNewPosition, 0);
                return;
            }

            long newPos = 0;
            // Positions come from FileStream.Seek, which allows moving past the end but throws
            // IOException before the start. An unrecognized origin writes 0 without moving the
            // stream.
            switch ((STREAM_SEEK)dwOrigin)
            {
                case STREAM_SEEK.SET:
                    newPos = _fileStream.Seek(dlibMove, SeekOrigin.Begin);
                    break;
                case STREAM_SEEK.CUR:
                    newPos = _fileStream.Seek(dlibMove, SeekOrigin.Current);
                    break;
                case STREAM_SEEK.END:
                    newPos = _fileStream.Seek(dlibMove, SeekOrigin.End);
                    break;
            }
            Marshal.WriteInt64(plibNewPosition, newPos);
        }
        #endregion
    }
}
