/*
 * Base for read-only COM IStream implementations handed to the drag data object. Subclasses supply
 * Read, Seek, Close and ItemName, and they must set _fileLength, which Stat reports as the size
 * and progress handlers divide by. The write, lock, clone, commit, revert and resize members throw
 * NotImplementedException. Cancel sets a one-way flag that subclass reads and seeks check, and
 * subclasses announce reads through DataRead.
 */
using System;
using System.Runtime.InteropServices.ComTypes;

namespace iExplorer.File_System_Item.DragAndDrop
{
    abstract class ReadableIStream : System.Runtime.InteropServices.ComTypes.IStream
    {
        #region Implementations of IStream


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

        /// <summary>
        /// Values match the IStream seek origins that subclasses cast dwOrigin to.
        /// </summary>
        protected enum STREAM_SEEK
        {
            SET = 0, CUR = 1, END = 2
        }

        protected enum STGTY
        {
            STORAGE = 1, STREAM = 2, LOCKBYTES = 3, PROPERTY = 4
        }

        public virtual void LockRegion(long libOffset, long cb, int dwLockType)
        {
            throw new NotImplementedException();
        }

        public virtual void Revert()
        {
            throw new NotImplementedException();
        }

        public virtual void SetSize(long libNewSize)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Reports only the size and the stream type; times, mode, locks and name are zero or null
        /// whatever grfStatFlag requests.
        /// </summary>
        public virtual void Stat(out STATSTG pstatstg, int grfStatFlag)
        {
            pstatstg = new STATSTG();
            pstatstg.atime.dwHighDateTime = 0;
            pstatstg.atime.dwLowDateTime = 0;
            pstatstg.cbSize = _fileLength;
            pstatstg.clsid = Guid.Empty;
            pstatstg.ctime = pstatstg.atime;
            pstatstg.grfLocksSupported = 0;
            pstatstg.grfMode = 0;
            pstatstg.grfStateBits = 0;
            pstatstg.mtime = pstatstg.atime;
            pstatstg.pwcsName = null;
            pstatstg.type = Convert.ToInt32(STGTY.STREAM);
        }

        public virtual void UnlockRegion(long libOffset, long cb, int dwLockType)
        {
            throw new NotImplementedException();
        }

        public virtual void Write(byte[] pv, int cb, IntPtr pcbWritten)
        {
            throw new NotImplementedException();
        }
        #endregion

        private bool _isCanceled;
        public bool IsCanceled
        {
            get { return _isCanceled; }
        }
        /// <summary>
        /// There is no way to clear the flag, so a canceled stream stays canceled.
        /// </summary>
        public virtual void Cancel()
        {
            _isCanceled = true;
        }

        /// <summary>
        /// Starts with an empty delegate so OnDataRead can invoke it without a null check.
        /// </summary>
        public event DataReadEventHandler DataRead = delegate { };

        protected ReadableIStream()
        {
        }

        protected virtual void OnDataRead(DataReadEventArgs e)
        {
            DataRead(this, e);
        }

        protected long _fileLength;
        public long FileLength
        {
            get { return _fileLength; }
        }

        public abstract string ItemName
        {
            get;
        }

        public abstract void Close();

        public abstract void Read(byte[] pv, int cb, IntPtr pcbRead);

        public abstract void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition);
    }
}
