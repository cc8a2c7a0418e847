/*
 * Represents a backup's contacts as a single read-only item with no child items. The contacts are
 * shown by the address book centre view from a database object created along with the item.
 * Refreshing children only runs that database's load task, and only once the parent backup reports
 * it is ready.
 */
using iExplorer.Database_Parsing.Backups.Address_Book;
using System.Collections.Generic;
using System.ComponentModel;

namespace iExplorer
{
    public class IEFSIAddressBookRoot : FileSystemItem, INotifyPropertyChanged
    {
        #region Public Properties

        private IEAddressBookDatabase _addressBookDatabase;

        public IEAddressBookDatabase AddressBookDatabase
        {
            get { return _addressBookDatabase; }
            set
            {
                if (Equals(_addressBookDatabase, value)) return;
                _addressBookDatabase = value;
                OnPropertyChanged(nameof(AddressBookDatabase));
            }
        }

        #endregion

        /// <summary>
        /// The database is bound to the backup root at construction, before any refresh, so it
        /// exists even while the backup is not yet ready.
        /// </summary>
        public IEFSIAddressBookRoot(IEBackupFSI parentBackupFSI) : base(parentBackupFSI, FSItemType.AddressBookRoot, null, "Contacts", true)
        {
            AddressBookDatabase = new IEAddressBookDatabase(BackupRootFSI);
        }

        #region FSI Rendering Properties

        public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.AddressBook;

        public override NavbarIconType NavbarIcon => NavbarIconType.AddressBook;
        
        public override bool IsReadOnly => true;

        #endregion FSI Rendering Properties

        #region Children Handling

        internal override List<FileSystemItem> _RefreshChildren()
        {
            // Skipped when there is no parent backup or it is not ready; a later refresh can load
            // it.
            if (ParentBackupFSI?.Backup.BackupIsReady == true)
            {
                AddressBookDatabase.LoadDatabaseTask.StartAndWait(false);
            }

            // Always null: the contacts live in AddressBookDatabase rather than in child items,
            // which is also why the navbar expander is hidden.
            return null;
        }

        #endregion

        public override bool NavbarExpanderIsVisible => false;
    }
}
