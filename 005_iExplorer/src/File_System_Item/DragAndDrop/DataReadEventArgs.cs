/*
 * Carries one read's progress from a ReadableIStream to DataRead handlers: the bytes returned by
 * that call and the stream position afterwards, both fixed at construction.
 */
namespace iExplorer.File_System_Item.DragAndDrop
{
    class DataReadEventArgs
    {
        private long _numBytesRead;
        public long NumBytesRead
        {
            get { return _numBytesRead; }
        }
        private long _currentPosition;
        public long CurrentPosition
        {
            get { return _currentPosition; }
        }

        public DataReadEventArgs(long numBytesRead, long currentPosition)
        {
            _numBytesRead = numBytesRead;
            _currentPosition = currentPosition;
        }
    }
}
