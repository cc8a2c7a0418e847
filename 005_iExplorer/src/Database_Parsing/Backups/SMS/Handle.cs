/*
 * Wraps one row of the Messages handle table, exposing its address in raw, display and lookup-key
 * form and resolving it to an address-book person. The person lookup runs once per instance and is
 * then served from a DictionaryCache. Name properties fall back to the formatted address when no
 * person matches. The reader attaches handle rows with the same address to MergedHandles, so
 * MergedRowIds can cover all of them in queries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Utilities;
using PhoneNumbers;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    public class Handle
    {
        private IEBackupFSI BackupRootFSI { get; set; }

        private Dictionary<string, object> DBRow { get; set; }

        /// <summary>
        /// Other handle rows with the same Address, attached by the reader while this instance
        /// stays the representative.
        /// </summary>
        public List<Handle> MergedHandles { get; } = new List<Handle>();
        private DictionaryCache Cache { get; } = new DictionaryCache();

        public Handle(IEBackupFSI backupRootFSI, Dictionary<string, object> dbRow)
        {
            BackupRootFSI = backupRootFSI;
            DBRow = dbRow;
        }

        /// <summary>
        /// Indexing throws when the row has no id column.
        /// </summary>
        public string Address => DBRow["id"].ToString();

        public string FormattedAddress => Address?.PrettifyPhoneNumber();

        public ABPerson Person
        {
            get
            {
                const string personKey = "iExplorer.Database_Parsing.Backups.SMS.Handle.Person";
                // The address-book search runs on the first read only; later reads return the
                // cached result.
                if (Cache.Contains(personKey))
                {
                    return Cache.Retrieve<ABPerson>(personKey);
                }
                var person = BackupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithAddress(AddressAsDictKey);
                Cache.Store(personKey, person);
                return person;
            }
        }

        private long RowId => (long)DBRow.ValueOrDefault("ROWID");

        /// <summary>
        /// Merged rows' ids come first and this row's own id comes last.
        /// </summary>
        public IEnumerable<long> MergedRowIds => MergedHandles.Select(h => h.RowId).Concat(new[] { RowId });

        public string FirstName => Person?.First ?? FormattedAddress;

        public string FullName => Person?.DisplayName ?? FormattedAddress;

        /// <summary>
        /// With a matched person this gives "Full Name (formatted address)"; without one, only the
        /// formatted address.
        /// </summary>
        public string NameAndHandle => Person?.DisplayName == null ? FormattedAddress : FullName + " (" + FormattedAddress + ")";
        
        /// <summary>
        /// Phone-like addresses are normalized with PhoneNumberUtil so they match the address
        /// book's keys; other addresses pass through unchanged.
        /// </summary>
        public string AddressAsDictKey => Address != null ? PhoneNumberUtil.IsViablePhoneNumber(Address) ? PhoneNumberUtil.Normalize(Address) : Address : null;
        
        public List<KeyValuePair<string, string>> ExportDetails
        {
            get
            {
                var valuesToReturn = new List<KeyValuePair<string, string>>();
                if (!string.IsNullOrEmpty(FormattedAddress))
                {
                    valuesToReturn.Add(new KeyValuePair<string, string>("Address", FormattedAddress));
                }

                if (!string.IsNullOrEmpty(Person?.DisplayName))
                {
                    valuesToReturn.Add(new KeyValuePair<string, string>("Name", Person?.DisplayName));
                }
                return valuesToReturn;
            }
        }

        /// <summary>
        /// Joins the values in the order ExportDetails adds them: address first, then name.
        /// </summary>
        public string ExportDetailsString => ExportDetails?.Select(x => x.Value).Compact().Join(", ");
    }
}
