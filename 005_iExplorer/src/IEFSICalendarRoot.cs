/*
 * Represents a backup's calendar as a read-only item with no children, backed by a calendar
 * database created in the constructor from the backup root. A children refresh loads that database
 * synchronously once the parent backup is ready. The calendar centre view then displays it, with
 * previews turned off.
 */
using iExplorer.Database_Parsing.Backups.Calendar;
using System.Collections.Generic;

namespace iExplorer
{
    public class IEFSICalendarRoot : FileSystemItem
    {
        #region Public Properties

        private IECalendarDatabase _calendarDatabase;

        public IECalendarDatabase CalendarDatabase
        {
            get { return _calendarDatabase; }
            set
            {
                if (Equals(_calendarDatabase, value)) return;
                _calendarDatabase = value;
                OnPropertyChanged(nameof(CalendarDatabase));
            }
        }

        #endregion

        public IEFSICalendarRoot(IEBackupFSI parentBackupFSI) : base(parentBackupFSI, FSItemType.CalendarRoot, null, "Calendar", true)
        {
            CalendarDatabase = new IECalendarDatabase(BackupRootFSI);
        }

        #region FSI Rendering Properties

        public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.Calendar;

        public override NavbarIconType NavbarIcon => NavbarIconType.Calendar;

        #endregion FSI Rendering Properties

        #region Children Handling

        /// <summary>
        /// Waits for the load only when the parent backup exists and is ready; otherwise nothing
        /// happens, and a later refresh can load it.
        /// </summary>
        internal override List<FileSystemItem> _RefreshChildren()
        {
            if (ParentBackupFSI?.Backup.BackupIsReady == true)
            {
                CalendarDatabase.LoadDatabaseTask.StartAndWait(false);
            }

            // No child items are returned; the data is reached through CalendarDatabase instead.
            return null;
        }
        #endregion

        public override bool IsReadOnly => true;
        
        public override bool NavbarExpanderIsVisible => false;

        public override bool CenterAreaViewModeAllowsPreview => false;
    }
}
