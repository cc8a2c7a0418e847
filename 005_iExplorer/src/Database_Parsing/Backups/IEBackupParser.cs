/*
 * Base for parsers of a backup's databases. It tracks parse status and runs the subclass's
 * BeginParsing only while the status is NotParsed and the backup explorer has finished loading
 * non-empty children. ParseIfNeeded does this on a new thread, and ParseIfNeededAndWait does it on
 * the calling thread. A subclass returning true from RequiresAddressBookParsed gets the backup's
 * address book database parsed first, on the same thread.
 */
using TorriVo;
using System;
using System.Linq;

using Selmelin;
using System.Threading;

namespace iExplorer.Database_Parsing.Backups
{
    public abstract partial class IEBackupParser
    {
        public enum IEParsingStatus
        {
            NotParsed,
            BusyParsing,
            Parsed,
            NotAvailable
        }

        /// <summary>
        /// Moves from NotParsed to BusyParsing to Parsed. BeginParsing may set NotAvailable, which
        /// is then kept.
        /// </summary>
        protected IEParsingStatus _parsingStatus;

        public readonly IEBackupFSI _backupRootFSI;

        public abstract void BeginParsing();
        public abstract IEFileSystemItem GetActiveFSI();

        public IEBackupParser(IEBackupFSI backupRootFSI)
        {
            _backupRootFSI = backupRootFSI;
        }

        public void ParseIfNeeded()
        {
            var thread = new Thread(ParseIfNeededThreadStart);
            thread.Start();
        }

        public void ParseIfNeededAndWait()
        {
            ParseIfNeededThreadStart();
        }

        /// <summary>
        /// While the explorer is still NotLoaded, this only calls RefreshChildren and leaves the
        /// status at NotParsed, so a later call does the parsing.
        /// </summary>
        void ParseIfNeededThreadStart()
        {
            if (_parsingStatus == IEParsingStatus.NotParsed)
            {
                if (_backupRootFSI.fsi_BackupExplorer.BackupExplorerLoadState == BackupLoadState.Finished)
                {
                    var children = _backupRootFSI.fsi_BackupExplorer.Children.ToList();

                    if (children != null && children.Count > 0)
                    {
                        if (RequiresAddressBookParsed)
                        {
                            if (_backupRootFSI.fsi_AddressBook.AddressBookDatabase._parsingStatus != IEParsingStatus.Parsed
                                || _backupRootFSI.fsi_AddressBook.AddressBookDatabase._parsingStatus != IEParsingStatus.NotAvailable)
                            {
                                _backupRootFSI.fsi_AddressBook.AddressBookDatabase.ParseIfNeededAndWait();
                            }
                        }

                        _parsingStatus = IEParsingStatus.BusyParsing;

                        Selmelin.MPStatusManager.SimpleStatusBlock("Loading database...", () =>
                        {
                            BeginParsing();
                        });

                        // NotAvailable set inside BeginParsing is kept; any other outcome becomes
                        // Parsed.
                        if (_parsingStatus != IEParsingStatus.NotAvailable) { _parsingStatus = IEParsingStatus.Parsed; }

                        if (IEMainWindow.ActiveWindow != null)
                        {
                            var activeTabItemCtrl = MainTabControl.SharedInstance;
                            // BeginInvoke queues the content refresh on the tab control's
                            // dispatcher, because this method may be running on a worker thread.
                            activeTabItemCtrl.Dispatcher.BeginInvoke((Action)(() =>
                            {
                                activeTabItemCtrl.updateCenterContentAreaWithFSI(IEMainWindow.ActiveWindow.SelectedFSIDirectory);
                            }));
                        }
                    }
                }
                else if (_backupRootFSI.fsi_BackupExplorer.BackupExplorerLoadState == BackupLoadState.NotLoaded)
                {
                    _backupRootFSI.fsi_BackupExplorer.RefreshChildren();
                }
            }
        }

        /// <summary>
        /// Subclasses override this to return true when the address book must be parsed before
        /// their own BeginParsing runs.
        /// </summary>
        public virtual bool RequiresAddressBookParsed { get { return false; } }
    }
}
