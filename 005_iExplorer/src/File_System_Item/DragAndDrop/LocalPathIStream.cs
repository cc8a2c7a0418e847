/*
 * Serves a file on the local disk as a read-only COM stream for drag and drop. It opens a
 * FileStream in the constructor and delegates reads and seeks to it, so the position lives in that
 * stream. DataRead events carry the stream's position after each read. Close must be called to
 * release the file handle. After Cancel, Read returns zero bytes and Seek reports position zero
 * without moving.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace iExplorer.File_System_Item.DragAndDrop
{
	public class LocalPathIStream : ReadableIStream
    {
        private FileStream _fileStream;
        private IELocalFSI Fsi { get; set; }
        private string FilePath { get; set; }
        public LocalPathIStream(IELocalFSI fsi)
        {

            this.Fsi = fsi;
            this.FilePath = fsi.FullLocalPath;
            // Opening here means a missing or inaccessible file throws from the constructor rather
            // than on the first Read.
            this._fileStream = new FileStream(fsi.FullLocalPath, FileMode.Open, FileAccess.Read);
        }

        public LocalPathIStream(string path)
        {
            this.FilePath = path;
            this._fileStream = new FileStream(path, FileMode.Open, FileAccess.Read);
        }

        public override long FileLength
        {
            get
            {
                // Read from the file system on each call, not from the open stream, so it reflects
                // the size on disk at the moment Stat asks for it.
                return new FileInfo(this.FilePath).Length;
            }
        }

        public override string ItemName => Path.GetFileName(this.FilePath ?? this.Fsi.FullLocalPath);

        public override void Close()
        {
            this._fileStream.Close();
        }

        public override void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            if (base.IsCanceled)
            {
                Marshal.WriteInt32(pcbRead, 0);
                return;
            }
            int count = this._fileStream.Read(pv, 0, cb);
            this.OnDataRead(new DataReadEventArgs(count, this._fileStream.Position));
            Marshal.WriteInt32(pcbRead, count);
        }

        public override void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            if (base.IsCanceled)
            {
                Marshal.WriteInt64(plibNewPosition, 0);
                return;
            }
            long newPos = 0;
            switch ((ReadableIStream.STREAM_SEEK)dwOrigin)
            {
                case ReadableIStream.STREAM_SEEK.SET:
                    newPos = this._fileStream.Seek(dlibMove, SeekOrigin.Begin);
                    break;
                case ReadableIStream.STREAM_SEEK.CUR:
                    newPos = this._fileStream.Seek(dlibMove, SeekOrigin.Current);
                    break;
                case ReadableIStream.STREAM_SEEK.END:
                    newPos = this._fileStream.Seek(dlibMove, SeekOrigin.End);
                    break;
                // An unrecognised origin leaves newPos at 0 and does not move the stream, so zero
                // is reported back.
                default:
                    break;
            }
            Marshal.WriteInt64(plibNewPosition, newPos);
        }
    }
}
