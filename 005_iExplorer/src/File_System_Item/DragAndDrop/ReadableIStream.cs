/*
 * Defines the base for read-only COM IStream objects handed out during drag and drop, plus the
 * event arguments and delegate used to report progress after each read. Subclasses supply Read,
 * Seek, Close, ItemName and usually FileLength. The base fills Stat from FileLength and keeps a
 * one-way cancel flag that subclasses check. Members other than Read, Seek and Stat throw
 * NotImplementedException.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace iExplorer.File_System_Item.DragAndDrop
{
	public class DataReadEventArgs
    {
        private long _numBytesRead;
        private long _currentPosition;
        public DataReadEventArgs(long numBytesRead, long currentPosition)
        {
            _numBytesRead = numBytesRead;
            _currentPosition = currentPosition;
        }

        public long NumBytesRead { get { return _numBytesRead; } }
        public long CurrentPosition { get { return _currentPosition; } }

    }

    public delegate void DataReadEventHandler(object sender, DataReadEventArgs e);
    public abstract class ReadableIStream : IStream
    {
        /// <summary>
        /// Starts with an empty handler so OnDataRead can invoke it without a null check.
        /// </summary>
        public event DataReadEventHandler DataRead = (a,b) => { };

        protected enum STGTY
        {
            STORAGE = 1,
            STREAM = 2,
            LOCKBYTES = 3,
            PROPERTY = 4
        }

        /// <summary>
        /// Values match the COM STREAM_SEEK origins passed as dwOrigin, so subclasses can cast the
        /// int directly.
        /// </summary>
        protected enum STREAM_SEEK
        {
            SET = 0,
            CUR = 1,
            END = 2
        }

		public abstract string ItemName { get; }

		public abstract void Close();

		public virtual long FileLength
		{
			get
			{
				throw new NotImplementedException();
			}
		}

		private bool _isCanceled;
		public bool IsCanceled
		{
			get { return _isCanceled; }
		}

		/// <summary>
		/// Sets the flag permanently. Nothing here clears it, so a canceled stream stays canceled.
		/// </summary>
		public virtual void Cancel()
		{
			this._isCanceled = true;
		}

		public abstract void Read(byte[] pv, int cb, IntPtr pcbRead);

		/// <summary>
		/// Reports only size and type: timestamps are zeroed, pwcsName is null and grfStatFlag is
		/// ignored. cbSize comes from FileLength, which throws here unless a subclass overrides it.
		/// </summary>
		public virtual void Stat(out System.Runtime.InteropServices.ComTypes.STATSTG pstatstg, int grfStatFlag)
		{
			pstatstg = new System.Runtime.InteropServices.ComTypes.STATSTG();
			pstatstg.atime.dwHighDateTime = pstatstg.atime.dwLowDateTime = 0;
			pstatstg.cbSize = this.FileLength;
			pstatstg.clsid = Guid.Empty;
			pstatstg.ctime = pstatstg.atime;
			pstatstg.grfLocksSupported = 0;
			pstatstg.grfMode = 0;
			pstatstg.grfStateBits = 0;
			pstatstg.mtime = pstatstg.atime;
			pstatstg.pwcsName = null;
			pstatstg.type = Convert.ToInt32(ReadableIStream.STGTY.STREAM);
		}

		protected virtual void OnDataRead(DataReadEventArgs e)
		{
			this.DataRead(this, e);
		}

		public abstract void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition);

		public virtual void SetSize(long libNewSize)
		{
			throw new NotImplementedException();
		}

		public virtual void UnlockRegion(long libOffset, long cb, int dwLockType)
		{
			throw new NotImplementedException();
		}

		public virtual void Write(byte[] pv, int cb, IntPtr pcbWritten)
		{
			throw new NotImplementedException();
		}

		public virtual void Clone(out IStream ppstm)
		{
			throw new NotImplementedException();
		}

		public virtual void Commit(int grfCommitFlags)
		{
			throw new NotImplementedException();
		}

		public virtual void CopyTo(IStream pstm, long cb, IntPtr pcbRead, IntPtr pcbWritten)
		{
			throw new NotImplementedException();
		}

		public virtual void LockRegion(long libOffset, long cb, int dwLockType)
		{
			throw new NotImplementedException();
		}

		public virtual void Revert()
		{
			throw new NotImplementedException();
		}
	}
}
