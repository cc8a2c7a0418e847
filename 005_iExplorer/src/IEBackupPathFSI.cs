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

        /// <summary>
        /// The file's extension with its dot (".jpg"); empty for none.
        /// </summary>
        public string Extension
        {
            get { return System.IO.Path.GetExtension(DisplayName ?? ""); }
        }
    }
}
