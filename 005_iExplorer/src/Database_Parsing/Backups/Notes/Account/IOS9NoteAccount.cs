/*
 * Wraps one account row that IOS9DbReader reads from ZICCLOUDSYNCINGOBJECT and exposes it as a
 * NoteAccount, reading the stored row again on each property access.
 */
using System.Collections.Generic;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes.Account
{
    public class IOS9NoteAccount : NoteAccount
    {
        private Dictionary<string, object> DBRow { get; set; }

        public IOS9NoteAccount(Dictionary<string, object> dbRow)
        {
            DBRow = dbRow;
        }

        public override long AccountID => (long) DBRow["Z_PK"];
        /// <summary>
        /// Only a ZACCOUNTTYPE of 1 maps to Local; any other value, null included, maps to Remote.
        /// </summary>
        public override Type AccountType => (long?) DBRow.ValueOrDefault("ZACCOUNTTYPE") == 1 ? Type.Local : Type.Remote;
        public override string DisplayName => (string) DBRow.ValueOrDefault("ZNAME");
        public override string SortName => (string) DBRow.ValueOrDefault("ZACCOUNTNAMEFORACCOUNTLISTSORTING");
    }
}
