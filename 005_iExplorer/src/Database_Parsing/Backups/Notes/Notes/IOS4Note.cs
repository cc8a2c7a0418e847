/*
 * Presents one row of the older notes table as a LegacyNote. Title, dates and body id come from
 * fixed column names, and attachments load through the parent's reader cast to IOS4DbReader.
 */
using iExplorer.Database_Parsing.Backups.Notes.DB_Reader;
using iExplorer.Utilities;
using System;
using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.Notes.Notes
{
    public class IOS4Note : LegacyNote
    {
        public IOS4Note(IEBackupFSI backupFSI, Dictionary<string, object> dbRow) : base(backupFSI, dbRow)
        {
        }

        /// <summary>
        /// This is a direct unbox, so the column must hold a boxed long or the cast throws.
        /// </summary>
        public long NoteId => (long) DBRow["Z_PK"];

        public override string Title => DBRow.ValueOrDefault("ZTITLE").ToString();

        public override DateTime DateCreated
            => SQLiteHelper.SqlDateFrom2001(DBRow["ZCREATIONDATE"]);

        public override DateTime DateModified
            => SQLiteHelper.SqlDateFrom2001(DBRow["ZMODIFICATIONDATE"]);

        public override long BodyId => (long) DBRow["ZBODY"];

        public override Dictionary<string, LegacyNoteAttachment> Attachments
            => ((IOS4DbReader) Parent.DBReader).LoadNoteAttachments(this);
    }
}
