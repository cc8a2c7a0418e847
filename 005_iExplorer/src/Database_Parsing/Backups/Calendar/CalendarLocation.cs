/*
 * Exposes the title and owning item id of one calendar location row, reading the dictionary on
 * each access.
 */
using iExplorer.Utilities;
using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.Calendar
{
    public class CalendarLocation
    {
        private Dictionary<string, object> DBRow { get; set; }
        private IEBackupFSI BackupFSI { get; set; }
        
        public CalendarLocation(IEBackupFSI backupFSI, Dictionary<string, object> dbRow)
        {
            BackupFSI = backupFSI;
            DBRow = dbRow;
        }

        public string Title => DBRow["title"].ToString();
        /// <summary>
        /// A null owner id becomes -1.
        /// </summary>
        public long ItemOwnerId => SQLiteHelper.SqlLong(DBRow["item_owner_id"]) ?? -1;

    }
}
