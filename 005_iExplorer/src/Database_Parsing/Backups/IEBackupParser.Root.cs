using System;
using iExplorer.Tasks;

namespace iExplorer.Database_Parsing.Backups
{
    public abstract partial class IEBackupParser
    {
        /// <summary>
        /// The backup whose database this reader parses (the newer readers' name for
        /// _backupRootFSI).
        /// </summary>
        public IEBackupFSI BackupRootFSI => _backupRootFSI;

        /// <summary>
        /// Parsing has ended: the database was read, or the backup does not hold it. The views
        /// show their empty state only then.
        /// </summary>
        public bool DatabaseLoadingFinished => _parsingStatus == IEParsingStatus.Parsed || _parsingStatus == IEParsingStatus.NotAvailable;

        private IETask _loadDatabaseTask;
        private readonly object _loadDatabaseTaskLock = new object();

        /// <summary>
        /// The newer items' way to parse: a task that parses the database once (the address book
        /// first when this reader needs it). A new task is made when the last one failed.
        /// </summary>
        public IETask LoadDatabaseTask
        {
            get
            {
                lock (_loadDatabaseTaskLock)
                {
                    if (_loadDatabaseTask == null || (_loadDatabaseTask.HasEnded && _parsingStatus == IEParsingStatus.NotParsed))
                    {
                        _loadDatabaseTask = new IETask(new Action(LoadDatabase), "Loading database");
                    }
                    return _loadDatabaseTask;
                }
            }
        }

        private void LoadDatabase()
        {
            if (_parsingStatus == IEParsingStatus.Parsed || _parsingStatus == IEParsingStatus.NotAvailable)
                return;
            if (RequiresAddressBookParsed)
                _backupRootFSI.fsi_AddressBook?.AddressBookDatabase?.LoadDatabaseTask.StartAndWait(true);

            _parsingStatus = IEParsingStatus.BusyParsing;
            try
            {
                BeginParsing();
            }
            catch
            {
                _parsingStatus = IEParsingStatus.NotParsed;
                throw;
            }
            // BeginParsing may set NotAvailable, and that value is kept.
            if (_parsingStatus != IEParsingStatus.NotAvailable)
                _parsingStatus = IEParsingStatus.Parsed;
        }
    }
}
