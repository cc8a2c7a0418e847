/*
 * Placeholder item labeled "Loading..." that has the file type and nothing behind it: reads return
 * an empty array, writes report zero bytes and WriteStream writes nothing. Its mounted path is the
 * same label, and it reports itself as not read-only.
 */
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
    class IEFSIDummy : IEFileSystemItem
    {
        public IEFSIDummy(IEFileSystemItem parent) :
            base(parent, FSItemType.Dummy, true)
        {
            _displayName = "Loading...";
            _fileOrFolder = IEFileSystemItemFolderOrFile.File;
        }

        public override string MountedRelativePath
        {
            get { return DisplayName; }
        }

        public override void WriteStream(System.IO.Stream stream)
        {
        }


        public override byte[] ReadBytes(long dataOffset, int dataLength)
        {
            return new byte[0];
        }

        public override int WriteBytes(long dataOffset, byte[] buffer)
        {
            return 0;
        }

        public override bool IsReadOnly => false;

        public override IENavbarIconType NavbarIcon
        {
            get { return IENavbarIconType.Unknown; }
        }
    }
}
