namespace iExplorer.Database_Parsing.Backups
{
    public abstract partial class IEBackupParser
    {
        /// <summary>
        /// The backup whose database this reader parses (the newer readers' name for
        /// _backupRootFSI).
        /// </summary>
        public IEBackupFSI BackupRootFSI => _backupRootFSI;
    }
}
