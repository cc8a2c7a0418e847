namespace iExplorer
{
    /// <summary>
    /// Base for backup-path items; always calls the base constructor with true.
    /// </summary>
    public abstract class IEBackupPathFSI : FileSystemItem
    {
        public IEBackupPathFSI(FileSystemItem parent, FSItemType itemType) : base(parent, itemType, true)
        {

        }
    }
}
