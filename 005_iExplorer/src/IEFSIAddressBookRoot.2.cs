/*
 * Stands for the contacts view of a backup: a read-only node with no context menu that directs the
 * centre area to the address-book view. It owns the contacts database for its backup root, which
 * other items such as the backup's owner-name lookup query.
 */
using System.Linq;
using System.Windows.Controls;

using Selmelin;

using LOG = iExplorer.IEDebugLog;
using iExplorer.Database_Parsing.Backups.Address_Book;

namespace iExplorer
{
	internal class IEFSIAddressBookRoot : IEFileSystemItem
	{
		public readonly IEAddressBookDatabase AddressBookDatabase;

		public IEFSIAddressBookRoot(IEBackupFSI parentBackupFSI)
			: base(parentBackupFSI, FSItemType.AddressBookRoot, null, "Contacts", true)
		{
			// The node lists no items itself; contacts are shown by the centre view from the
			// database.
			this.ClearChildren_ThreadSafe();

			this.AddressBookDatabase = new IEAddressBookDatabase(this.BackupRootFSI);
		}



		//
		// properties overriden from IEFileSystemItem
		//
		public override IECenterAreaViewMode CenterAreaViewMode
		{
			get { return IECenterAreaViewMode.AddressBook; }
		}
		
		internal override IENavbarIconType NavbarIcon
		{
			get { return IENavbarIconType.AddressBook; }
		}

        public override bool IsReadOnly()
        {
            return true;
        }

        public override ContextMenu ContextMenu
        {
            get { return null; }
        }
	}

}
