/*
 * Presents a file on a connected device as a read-only COM stream for drag and drop. Reads and
 * seeks go through the Fsi's DevFile handle, so the position is tracked locally in CurrentOffset.
 * Once canceled, both Read and Seek report zero.
 */
using IDeviceLibrary;
using System;
using System.Runtime.InteropServices;

namespace iExplorer.File_System_Item.DragAndDrop
{
	public partial class DevicePathIStream : ReadableIStream
	{
		private IEDevicePathFSI Fsi { get; }

		public DevicePathIStream(IEDevicePathFSI fsi)
		{
			this.Fsi = fsi;
		}

		public override long FileLength => (long)(Fsi.FileLength.Value);

		public override string ItemName => Fsi.DevFile.FileName;

		public override void Close() => Fsi.DevFile.FileRefClose();

		/// <summary>
		/// Byte position kept locally. Read advances it by the count returned, and Seek replaces
		/// it.
		/// </summary>
		private long CurrentOffset;

		public override void Read(byte[] pv, int len, IntPtr pcbRead)
		{
			if (IsCanceled)
			{
				Marshal.WriteInt32(pcbRead, 0);
				return;
			}
			uint count = Fsi.DevFile.FileRefRead(pv, (uint)len);
			CurrentOffset += count;
			this.OnDataRead(new DataReadEventArgs(count, CurrentOffset));
			Marshal.WriteInt32(pcbRead, (int)count);
		}

		public override void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
		{
			if (IsCanceled)
			{
				Marshal.WriteInt64(plibNewPosition, 0);
				return;
			}

			long newOffset = 0;
			long FileSize = (long)Fsi.DevFile.FileSize;
			switch ((STREAM_SEEK)dwOrigin)
			{
				case STREAM_SEEK.SET:
					newOffset = dlibMove;
					break;
				case STREAM_SEEK.CUR:
					newOffset = CurrentOffset + dlibMove;
					break;
				case STREAM_SEEK.END:
					newOffset = FileSize + dlibMove;
					break;
			}
			// Clamps to [0, FileSize]. With a 1000-byte file, END with -100 gives 900, CUR with
			// +200 from 950 gives 1000, and an unrecognised origin leaves 0.
			CurrentOffset = Math.Min(Math.Max(0, newOffset), FileSize);
			Fsi.DevFile.FileRefSeek(CurrentOffset, OpenMode.Read);
			Marshal.WriteInt64(plibNewPosition, CurrentOffset);
		}
	}
}
