/*
 * Stands for the calendar view of a backup: a read-only node with no context menu that directs the
 * centre area to the calendar view and owns the calendar database for its backup root.
 */
using System.Linq;
using System.Windows.Controls;

using Selmelin;

using LOG = iExplorer.IEDebugLog;
using iExplorer.Database_Parsing.Backups.Calendar;

namespace iExplorer
{
	internal class IEFSICalendarRoot : IEFileSystemItem
	{
		public readonly IECalendarDatabase CalendarDatabase;

		public IEFSICalendarRoot(IEBackupFSI parentBackupFSI)
			: base(parentBackupFSI, FSItemType.CalendarRoot, null, "Calendar", true)
		{
			// The node lists no items itself; the centre view reads the database instead.
			this.ClearChildren_ThreadSafe();

			this.CalendarDatabase = new IECalendarDatabase(this.BackupRootFSI);
		}



		//
		// properties overriden from IEFileSystemItem
		//
		public override IECenterAreaViewMode CenterAreaViewMode
		{
			get { return IECenterAreaViewMode.Calendar; }
		}
		
		internal override IENavbarIconType NavbarIcon
		{
			get { return IENavbarIconType.Calendar; }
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
