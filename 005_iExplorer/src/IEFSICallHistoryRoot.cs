/*
 * Stands for the call-history view of a backup: a read-only node with no context menu that directs
 * the centre area to the call-history view and owns the call-history database for its backup root.
 * Its child refresh returns no items and only starts the database load.
 */
using System.Linq;
using System.Windows.Controls;

using Selmelin;

using LOG = iExplorer.IEDebugLog;
using iExplorer.Database_Parsing.Backups.Call_History;

namespace iExplorer
{
	public class IEFSICallHistoryRoot : IEFileSystemItem
	{
		public readonly IECallHistoryDatabase CallHistoryDatabase;

		public IEFSICallHistoryRoot(IEBackupFSI parentBackupFSI)
			: base(parentBackupFSI, FSItemType.CallHistoryRoot, null, "Call History", true)
		{
			this.ClearChildren_ThreadSafe();

			this.CallHistoryDatabase = new IECallHistoryDatabase(this.BackupRootFSI);
		}



		//
		// properties overriden from IEFileSystemItem
		//
		// The view reads the database: it is parsed when the item's children load, once the backup is ready.
		internal override System.Collections.Generic.List<FileSystemItem> _RefreshChildren()
		{
			// When the parent backup is missing or not yet ready, nothing is loaded now; otherwise
			// this refresh blocks until the load task finishes. Null is returned because the
			// centre view, not an item list, shows the data.
			if (ParentBackupFSI?.Backup.BackupIsReady == true) CallHistoryDatabase.LoadDatabaseTask.StartAndWait(false);
			return null;
		}

		public override IECenterAreaViewMode CenterAreaViewMode
		{
			get { return IECenterAreaViewMode.CallHistory; }
		}
		
		public override IENavbarIconType NavbarIcon
		{
			get { return IENavbarIconType.CallHistory; }
		}

		public override bool IsReadOnly => true;

        public override ContextMenu ContextMenu
        {
            get { return null; }
        }
	}

}
