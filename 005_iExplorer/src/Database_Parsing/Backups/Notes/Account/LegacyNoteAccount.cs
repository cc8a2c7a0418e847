/*
 * Exposes a ZACCOUNT row as a NoteAccount and also accepts a null row, which gives AccountID 0, a
 * Remote type and the display name Notes.
 */
using System.Collections.Generic;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes.Account
{
    public class LegacyNoteAccount : NoteAccount
    {
        private Dictionary<string, object> DBRow { get; set; }

        public LegacyNoteAccount(Dictionary<string, object> dbRow)
        {
            DBRow = dbRow;
        }

        public override long AccountID => (long?)DBRow?.ValueOrDefault("ZDEFAULTSTORE") ?? 0;
        /// <summary>
        /// A ZTYPE of 0 is Local; any other value, or no row at all, is Remote.
        /// </summary>
        public override Type AccountType => (long?)DBRow?.ValueOrDefault("ZTYPE") == 00 ? Type.Local : Type.Remote;
        public override string DisplayName => (string) DBRow?.ValueOrDefault("ZNAME") ?? "Notes";
        public override string SortName => $"z{AccountType}_{DisplayName}";
    }

}
