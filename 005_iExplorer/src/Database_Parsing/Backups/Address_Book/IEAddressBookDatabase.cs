/*
 * Reads an address book SQLite database from a backup and builds in-memory maps of persons, groups
 * and phone numbers, raising change notifications whenever one of those collections is replaced.
 * BeginParsing resolves the cached database path and then loads data in a fixed order: persons,
 * the two label tables, multi-values, and groups. Multi-values attach themselves to persons and
 * fill the phone-number lookup, and groups build their memberships from the persons already
 * loaded, so both steps depend on PersonsDict being filled first. Each table reader opens its own
 * connection through ParserUtilities and closes it when done. Contact images come from a second
 * database whose path and connection are memoized in a per-instance cache and reused across calls.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using System.IO;
using iExplorer.Utilities;
using PhoneNumbers;

namespace iExplorer.Database_Parsing.Backups.Address_Book
{
    //https://www.theiphonewiki.com/wiki/AddressBook
    public class IEAddressBookDatabase : IEBackupParser, IEBackupParserProtocol, INotifyPropertyChanged
    {
        string _DatabasePath;
        /// <summary>
        /// The setter compares values ordinally, so assigning an equal string (or null over null)
        /// raises no notification.
        /// </summary>
        public string DatabasePath { get { return _DatabasePath; } set
            {
                if (string.Equals(_DatabasePath, value, StringComparison.Ordinal))
                {
                    return;
                }

                _DatabasePath = value;
                OnPropertyChanged("DatabasePath");
            }
        }

        Dictionary<long, ABPerson> _PersonsDict;
        /// <summary>
        /// Dictionaries are compared by object.Equals, which here means by reference. "Persons" is
        /// raised as well because that property is derived from this dictionary and has no setter
        /// of its own to notify.
        /// </summary>
        public Dictionary<long, ABPerson> PersonsDict { get { return _PersonsDict; } set {
                if (object.Equals(_PersonsDict, value))
                {
                    return;
                }

                _PersonsDict = value;
                OnPropertyChanged("Persons");
                OnPropertyChanged("PersonsDict");
            } }

        Dictionary<long, ABGroup> _GroupsDict;
        public Dictionary<long, ABGroup> GroupsDict
        {
            get { return _GroupsDict; } set
            {
                if (object.Equals(_GroupsDict, value))
                {
                    return;
                }

                _GroupsDict = value;
                OnPropertyChanged("Groups");
                OnPropertyChanged("GroupsDict");
            }
        }

        /// <summary>
        /// Builds a new list snapshot from the dictionary values on every read. Returns null until
        /// GroupsDict has been assigned.
        /// </summary>
        public List<ABGroup> Groups
        {
            get
            {
                return GroupsDict?.Values.ToList();
            }
        }
        public List<ABPerson> Persons
        {
            get
            {
                return PersonsDict?.Values.ToList();
            }
        }

        /// <summary>
        /// Keyed by each multi-value's valueAsDictKey, where the first multi-value seen for a key
        /// wins. Only parseMultiValues assigns it, so it stays null if no database was found.
        /// </summary>
        Dictionary<string, ABMultiValue> _PhoneNumberToPersonLookup;
        public Dictionary<string, ABMultiValue> PhoneNumberToPersonLookup { get {
                return _PhoneNumberToPersonLookup;
            }
            private set
            {
                if (object.Equals(_PhoneNumberToPersonLookup, value))
                {
                    return;
                }

                _PhoneNumberToPersonLookup = value;
                OnPropertyChanged("PhoneNumberToPersonLookup");
            }
        }
        /// <summary>
        /// Per-instance memo for the image database path and its connection, keyed by the fully
        /// qualified property names used below.
        /// </summary>
        DictionaryCache Cache { get; } = new DictionaryCache();

        Dictionary<string, ABPerson> _personsByPhoneNumber = new Dictionary<string, ABPerson>();
        /// <summary>
        /// Keys are 1-based row positions, not table columns. Both label maps are assigned in
        /// BeginParsing before parseMultiValues, so ABMultiValue objects constructed there with
        /// this instance can already reach them.
        /// </summary>
        public Dictionary<long, string> multiValueLabels;
        public Dictionary<long, string> multiValueEntryLabels;

        public IEAddressBookDatabase(IEBackupFSI backupRootFSI) : base(backupRootFSI) { }
        #region creator
        public override void BeginParsing()
        {
            // GetCachedBackupFile may yield null, and the next check handles that case.
            DatabasePath = BackupRootFSI.GetCachedBackupFile("HomeDomain", "Library/AddressBook/AddressBook.sqlitedb");

            // When the file is absent, every collection stays null: Persons and Groups then return
            // null, and abPersonWithAddress returns null because the lookup is null.
            if (DatabasePath != null && File.Exists(DatabasePath))
            {
                // Persons must come first, because parseMultiValues and parseABGroups both index
                // into PersonsDict.
                PersonsDict = parseTableABPerson(DatabasePath);
                multiValueLabels = parseMultiValueLabels(DatabasePath);
                multiValueEntryLabels = parseMultiValueEntryLabels(DatabasePath);
                parseMultiValues(DatabasePath);


                GroupsDict = parseABGroups(DatabasePath);
            }
        }
        /// <summary>
        /// Turns each ABPerson row into a column-name-to-value dictionary and keys the new ABPerson
        /// by its ROWID. The cast requires ROWID to arrive as a boxed 64-bit integer, which is how
        /// SQLite integer columns are read.
        /// </summary>
        Dictionary<long, ABPerson> parseTableABPerson(string addressBookDBPath)
        {
            SQLiteConnection database = null;
            SQLiteCommand command = null;
            SQLiteDataReader SQLreader = null;

            Dictionary<long, ABPerson> ret = new Dictionary<long, ABPerson>();

            // If the table is missing, the reader stays null and an empty dictionary is returned.
            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABPerson"))
            {
                SQLreader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABPerson", ref database, ref command);
            }

            if (SQLreader != null)
            {
                // Column names are captured once, before any row is read. Each row's dictionary is
                // then built by indexing the reader with those names.
                var headers = SQLreader.GetValues().AllKeys;

                while (SQLreader.Read())
                {
                    IDictionary<string, object> result = headers.ToDictionary<string, string, object>((string c) => c, (string c) => SQLreader[c]);
                    ret.Add((long)result["ROWID"], new ABPerson(result, this));
                }
            }

            if (database != null)
            {
                database.Close();
            }
            return ret;
        }
        /// <summary>
        /// Returns a flat list of entries, which parseMultiValues later groups under their parent
        /// multi-value by parentID.
        /// </summary>
        List<ABMultiValueEntry> parseMultiValueEntries(string addressBookDBPath)
        {
            List<ABMultiValueEntry> ret = new List<ABMultiValueEntry>();
            SQLiteConnection database = null;
            SQLiteCommand command = null;
            SQLiteDataReader SQLreader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABMultiValueEntry"))
            {
                SQLreader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABMultiValueEntry", ref database, ref command);
            }

            if (SQLreader != null)
            {
                var headers = SQLreader.GetValues().AllKeys;

                while (SQLreader.Read())
                {
                    ret.Add(new ABMultiValueEntry(headers.ToDictionary((string c) => c, (string c) => SQLreader[c]), this));
                }
            }

            if (database != null)
            {
                database.Close();
            }
            return ret;

        }

        /// <summary>
        /// Each label is keyed by its position in read order rather than by a stored id: the third
        /// row read gets key 3. The "_$!&lt;" and "&gt;!$_" markers are stripped, so
        /// "_$!&lt;Home&gt;!$_" becomes "Home".
        /// </summary>
        Dictionary<long, string> parseMultiValueLabels(string addressBookDBPath)
        {
            Dictionary<long, string> ret = new Dictionary<long, string>();
            SQLiteConnection database = null;
            SQLiteCommand command = null;
            SQLiteDataReader SQLreader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABMultiValueLabel"))
            {
                SQLreader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABMultiValueLabel", ref database, ref command);
            }

            if (SQLreader != null)
            {
                long rowID = 0;
                while (SQLreader.Read())
                {
                    rowID++;
                    long recordId = rowID;
                    string value = ParserUtilities.ConvertSQLToString(SQLreader["value"]);
                    value = value.Replace("_$!<", "").Replace(">!$_", "");
                    ret.Add(recordId, value);
                }
            }

            if (database != null)
            {
                database.Close();
            }

            return ret;

        }

        /// <summary>
        /// Uses the same positional keying and marker stripping as parseMultiValueLabels, here over
        /// the ABMultiValueEntryKey table.
        /// </summary>
        Dictionary<long, string> parseMultiValueEntryLabels(string addressBookDBPath)
        {
            Dictionary<long, string> ret = new Dictionary<long, string>();
            SQLiteConnection database = null;
            SQLiteCommand command = null;
            SQLiteDataReader SQLreader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABMultiValueEntryKey"))
            {
                SQLreader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABMultiValueEntryKey", ref database, ref command);
            }


            if (SQLreader != null)
            {
                long rowID = 0;
                while (SQLreader.Read())
                {
                    rowID++;
                    long recordId = rowID;
                    string value = ParserUtilities.ConvertSQLToString(SQLreader["value"]);
                    value = value.Replace("_$!<", "").Replace(">!$_", "");
                    ret.Add(recordId, value);
                }
            }

            if (database != null)
            {
                database.Close();
            }

            return ret;

        }

        /// <summary>
        /// Maps an address to a person through PhoneNumberToPersonLookup. Blank or whitespace input
        /// returns null at once.
        /// </summary>
        public ABPerson abPersonWithAddress(string address)
        {
            if (string.IsNullOrWhiteSpace(address))
            {
                return null;
            }
            // A viable phone number is normalized to digits and then loses all leading '1'
            // characters; for example "+1 (555) 010-0000" becomes "15550100000" and then
            // "5550100000". Any other address is used unchanged. A match happens only if
            // valueAsDictKey was stored in the same form.
            string normalizedNumber = (PhoneNumberUtil.IsViablePhoneNumber(address) ? PhoneNumberUtil.Normalize(address).TrimStart(new char[] { '1' }) : address);
            var recordId = PhoneNumberToPersonLookup?.ValueOrDefault(normalizedNumber)?.RecordId;

            if (!recordId.HasValue)
            {
                return null;
            }
            // When the lookup exists, PersonsDict was assigned in the same BeginParsing run, so it
            // is not null here.
            return PersonsDict.ValueOrDefault(recordId.Value);

        }



        #region photos

        /// <summary>
        /// The path is resolved from the backup on first access and reused from the cache after
        /// that.
        /// </summary>
        public string AddressBookImagesDbCachedPath
        {
            get {
                    const string QualifiedName = "iExplorer.Database_Parsing.Backups.Address_Book.IEAddressBookDatabase.AddressBookImagesDbCachedPath";


                    string result;
                    if (Cache.Contains(QualifiedName))
                    {
                        result = Cache.Retrieve<string>(QualifiedName);
                    }
                    else
                    {
                        result = BackupRootFSI.GetCachedBackupFile("HomeDomain", "Library/AddressBook/AddressBookImages.sqlitedb");
                        Cache.Store (QualifiedName, result);
            }


                    return result;
            }
        }
        /// <summary>
        /// The connection is created lazily as a pooled, read-only connection to the images
        /// database and cached. ImageWithRecordID opens it when needed and leaves it open for later
        /// calls.
        /// </summary>
        public SQLiteConnection AddressBookImagesSqliteDb
        {
            get
            {
                    const string QualifiedName = "iExplorer.Database_Parsing.Backups.Address_Book.IEAddressBookDatabase.AddressBookImagesSqliteDb";


                    SQLiteConnection result;
                    if (Cache.Contains(QualifiedName))
                    {
                        result = Cache.Retrieve<SQLiteConnection>(QualifiedName);
                    }
                    else
                    {
                        result = new SQLiteConnection(new SQLiteConnectionStringBuilder() { DataSource = this.AddressBookImagesDbCachedPath, Pooling = true, ReadOnly = true }.ConnectionString);
                        Cache.Store (QualifiedName, result);
                    }

                    return result;

            }
        }

        /// <summary>
        /// Returns null when the images database file is absent. Otherwise it picks the thumbnail
        /// or full-size table as requested, falls back to the other one, and throws if neither
        /// table exists.
        /// </summary>
        public byte[] ImageWithRecordID(long recordId, bool thumbnail)
        {
            var addressBookImagesDbCachedPath = this.AddressBookImagesDbCachedPath;
            if (addressBookImagesDbCachedPath == null || !File.Exists(addressBookImagesDbCachedPath))
            {
                return null;
            }

            var tableName = thumbnail ? "ABImage" : "ABFullSizeImage";
            var fallbackTableName = thumbnail ? "ABFullSizeImage" : "ABImage";

            var tableNameToUse = ParserUtilities.SQLDatabaseContainsTable(addressBookImagesDbCachedPath, tableName) ? tableName :
                (ParserUtilities.SQLDatabaseContainsTable(addressBookImagesDbCachedPath, fallbackTableName) ? fallbackTableName : null);

            if (tableNameToUse == null)
            {
                throw new Exception("table not found");
            }

            byte[] imageData = null;

                // The cached connection is reopened whenever it is closed or broken, so calls
                // after a failure can still query it.
                if (AddressBookImagesSqliteDb.State.In(System.Data.ConnectionState.Closed, System.Data.ConnectionState.Broken)) {
                    AddressBookImagesSqliteDb.Open();
            }


                // Selects the rows for the record, but only the first row is read, because the
                // loop breaks after one pass.
                using (var command = new SQLiteCommand(string.Format("SELECT * FROM {0} WHERE record_id = '{1}'", tableNameToUse, recordId), AddressBookImagesSqliteDb))
                using (SQLiteDataReader sqlReader = command.ExecuteReader())
                {
                    var headers = sqlReader.GetValues().AllKeys;
                    if (sqlReader != null)
                    {
                        while (sqlReader.Read())
                        {
                            IDictionary<string, object> result = headers.ToDictionary<string, string, object>((string c) => c, (string c) => sqlReader[c]);


                            // The as-cast yields null when the column is missing, DBNull, or not a
                            // blob, so the caller receives null in those cases.
                            imageData = result.ValueOrDefault("data") as byte[];

                            break;

                        }
                    }



                }

            return imageData;
        }

        #endregion

        /// <summary>
        /// Adds a synthetic "(All)" group with ID 0 that holds every person; this needs PersonsDict
        /// to be assigned beforehand. Real groups are keyed by their ROWID and filled from
        /// ABGroupMembers.
        /// </summary>
        private Dictionary<long, ABGroup> parseABGroups(string addressBookDBPath)
        {
            Dictionary<long, ABGroup> ret = new Dictionary<long, ABGroup>();

            ABGroup allGroup = new ABGroup();
            allGroup._name = "(All)";
            allGroup.ID = 0;
            allGroup.isMaster = true;
            allGroup.Members.AddRange(this.PersonsDict.Values);
            ret.Add(allGroup.ID, allGroup);

            SQLiteConnection database = null;
            SQLiteCommand command = null;
            SQLiteDataReader SQLreader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABGroup"))
            {
                SQLreader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABGroup", ref database, ref command);
            }

            if (SQLreader != null)
            {
                while (SQLreader.Read())
                {
                    var abGroup = new ABGroup();
                    abGroup.ID = ParserUtilities.PolishRawSQLUInt(SQLreader["ROWID"]);
                    abGroup._name = ParserUtilities.ConvertSQLToString(SQLreader["Name"]);
                    ret.Add(abGroup.ID, abGroup);
                }
            }

            if (database != null)
            {
                database.Close();
            }

            // Clearing the reader means that, if ABGroupMembers is missing, the membership loop is
            // skipped instead of reusing the finished group reader.
            SQLreader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABGroupMembers"))
            {
                SQLreader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABGroupMembers", ref database, ref command);
            }

            if (SQLreader != null)
            {
                while (SQLreader.Read())
                {
                    var groupID = ParserUtilities.PolishRawSQLUInt(SQLreader["group_id"]);
                    var memberID = ParserUtilities.PolishRawSQLUInt(SQLreader["member_id"]);
                    // A membership row is applied only when both the person and the group are
                    // known; any other row is silently ignored.
                    if (PersonsDict.ContainsKey(memberID) & ret.ContainsKey(groupID))
                    {
                        ret[groupID].Members.Add(PersonsDict[memberID]);
                    }
                }
            }



            if (database != null)
            {
                database.Close();
            }

            return ret;
        }

        /// <summary>
        /// Builds PhoneNumberToPersonLookup and attaches each multi-value to its person, fetching
        /// every entry row up front so that multi-values with an empty Value can collect their
        /// parts.
        /// </summary>
        void parseMultiValues(string addressBookDBPath)
        {
            // A fresh lookup is created on each run, which replaces any earlier one and raises its
            // notification.
            PhoneNumberToPersonLookup = new Dictionary<string, ABMultiValue>();
            var multiValueEntries = parseMultiValueEntries(addressBookDBPath);
            SQLiteConnection database = null;
            SQLiteCommand command = null;
            SQLiteDataReader SQLreader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABMultiValue"))
            {
                SQLreader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABMultiValue", ref database, ref command);
            }

            if (SQLreader != null)
            {
                var headers = SQLreader.GetValues().AllKeys;

                while (SQLreader.Read())
                {
                    IDictionary<string, object> result = headers.ToDictionary((string c) => c, (string c) => SQLreader[c]);

                    var mv = new ABMultiValue(result, this);
                    // Only the first multi-value for a given key is kept, so a number shared by
                    // several persons resolves to whichever row was read first.
                    if (mv.valueAsDictKey != null && !PhoneNumberToPersonLookup.ContainsKey(mv.valueAsDictKey))
                    {
                        PhoneNumberToPersonLookup.Add(mv.valueAsDictKey, mv);
                    }
                    if (string.IsNullOrEmpty(mv.Value))
                    {
                        // Every entry whose parentID equals this multi-value's UID is gathered.
                        // The list is scanned in full for each such row.
                        mv.multiEntries = multiValueEntries.FindAll((ABMultiValueEntry x) => x.parentID == mv.UID).ToList();
                    }

                    // A multi-value whose RecordId matches no loaded person is not attached to
                    // anyone, but it stays in the lookup.
                    PersonsDict.ValueOrDefault(mv.RecordId.Value)?._multiValue.Add(mv);
                }
            }



            if (database != null)
            {
                database.Close();
            }
        }

        #endregion

        #region fsi duties
        public override FileSystemItem GetActiveFSI()
        {
            return BackupRootFSI.fsi_AddressBook;
        }
        #endregion

        #region propertychanged
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The handler is copied to a local first, so a subscriber removed between the null check
        /// and the call cannot cause a null invocation.
        /// </summary>
        public virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (!(handler == null))
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion
    }
}
