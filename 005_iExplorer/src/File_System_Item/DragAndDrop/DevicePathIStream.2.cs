/*
 * Serves a device file as a COM IStream by pulling byte ranges from the device on demand. The
 * stream keeps its own byte cursor: Read copies the next chunk from copyBytesFromDevice into the
 * caller's buffer, advances the cursor and raises DataRead, while Seek moves the cursor within the
 * file length. Once canceled, both report zero. Close releases the file on the device.
 */
using System;
using System.Linq;
using System.IO;
using System.Runtime.InteropServices.ComTypes;
using System.Runtime.InteropServices;

namespace iExplorer.File_System_Item.DragAndDrop
{
    class DevicePathIStream : ReadableIStream
    {
        private IEDevicePathFSI _fsi;
        private long _currentByte;
        private string _itemName;

        public DevicePathIStream(IEDevicePathFSI fsi)
            : base()
        {
            _fsi = fsi;
            // FileLength must have a value, because Nullable.Value throws otherwise. The item name
            // is the last segment of the device path.
            _fileLength = (long) _fsi.FileLength.Value;
            _itemName = System.IO.Path.GetFileName(_fsi.FullPath);
        }

        #region ReadableIStream implementation

        public override string ItemName
        {
            get { return _itemName; }
        }

        public override void Close()
        {
            _fsi.Device.CloseFile(_fsi.FullPath, _fsi.Service);
        }

        public override void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            if (IsCanceled)
            {
                Marshal.WriteInt32(pcbRead, 0);
                return;
            }

            // Requests cb bytes at the cursor. A null or empty result reports zero bytes read,
            // which signals end of data, and raises no event.
            byte[] data = 
                _fsi.Device.copyBytesFromDevice(_fsi.FullPath, 
                               _currentByte, (uint) cb, _fsi.Service);
            int length = 0;
            if (data != null && data.Length != 0)
            {
                System.Array.Copy(data, pv, data.Length);
                length = data.Length;
                _currentByte += data.Length;
                OnDataRead(new DataReadEventArgs(length, _currentByte));
            }
            Marshal.WriteInt32(pcbRead, length);
        }

        public override void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            if (IsCanceled)
            {
                Marshal.WriteInt64(plibNewPosition, 0);
                return;
            }

            long seekOffset = 0;
            long fileLength = (long) _fsi.FileLength.Value;
            switch ((STREAM_SEEK)dwOrigin)
            {
                case STREAM_SEEK.SET:
                    seekOffset = dlibMove;
                    break;
                case STREAM_SEEK.CUR:
                    seekOffset = _currentByte + dlibMove;
                    break;
                case STREAM_SEEK.END:
                    seekOffset = fileLength + dlibMove;
                    break;
            }
            // Clamps the position to [0, length]. For a 1000-byte file, END with -50 gives 950,
            // SET 1200 gives 1000, and CUR -10 from position 5 gives 0. An unrecognized origin
            // leaves the offset at 0.
            _currentByte = Math.Min(Math.Max(0, seekOffset), fileLength);
            Marshal.WriteInt64(plibNewPosition, _currentByte);
        }
        #endregion
    }
}
