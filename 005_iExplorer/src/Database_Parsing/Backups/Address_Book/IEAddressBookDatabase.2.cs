/*
 * Loads a device backup's address book SQLite databases into in-memory people and groups.
 * BeginParsing finds the main and images database files through the backup explorer and, inside a
 * status block, fills the person dictionary first. It then reads the two label tables, the
 * multi-values (attached to persons) and the groups from the main file, and finally the thumbnails
 * from the images file. The order matters because multi-values, groups and thumbnails look persons
 * up by ROWID in _personsDict. Each parse opens its own connection through ParserUtilities, reads
 * one table, and closes that connection before returning. abPersonWithPhoneNumber then searches
 * the finished dictionary.
 */
namespace iExplorer.Database_Parsing.Backups.Address_Book
{
    using System;
    using System.Collections.Generic;
    using System.Data.Common;
    using System.Data.SQLite;
    using System.IO;
    using System.Linq;
    using iExplorer.Utilities;
    using TorriVo;
    using Selmelin;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media.Imaging;

    class IEAddressBookDatabase : IEBackupParser, IEBackupParserProtocol
    {
        /// <summary>
        /// Persons keyed by their ABPerson ROWID; holds only rows that had a name or an
        /// organization (see parseTableABPerson).
        /// </summary>
        private Dictionary<UInt32, ABPerson> _personsDict;
        private Dictionary<UInt32, ABGroup> _groupsDict;
        /// <summary>
        /// Label text keyed by the 1-based position of the row in ABMultiValueLabel, not by any
        /// column of that table; multiValueEntryLabels is built the same way from
        /// ABMultiValueEntryKey.
        /// </summary>
        public Dictionary<UInt32, String> multiValueLabels;
        public Dictionary<UInt32, String> multiValueEntryLabels;

        public Dictionary<UInt32, ABPerson> PersonsDict
        {
            get { return _personsDict; }
        }

        public Dictionary<UInt32, ABGroup> GroupDict
        {
            get { return _groupsDict; }
        }

        public List<ABGroup> Groups
        {
            get
            {
                // Returns null until parsing has filled the dictionary; otherwise builds a new
                // list on each call, so adding to or removing from the list leaves the dictionary
                // unchanged.
                if (GroupDict != null)
                {
                    return GroupDict.Values.ToList();
                }
                return null;
            }
        }


        public List<ABPerson> Persons
        {
            get
            {
                if (PersonsDict != null)
                {
                    return PersonsDict.Values.ToList();
                }
                return null;
            }
        }

        public IEAddressBookDatabase(IEBackupFSI backupRootFSI) : base(backupRootFSI)
        {
        }


        public override void BeginParsing()
        {
            // Marked busy before the status block runs, and set to Parsed only at the end of that
            // block.
            _parsingStatus = IEParsingStatus.BusyParsing;

            string statusString = "Loading Address Book";

            MPStatusManager.SimpleStatusBlock(statusString, () =>
            {
                // Parse the address book database
                IEBackupPathFSI addressBookDatabaseFSI = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain", "Library/AddressBook/AddressBook.sqlitedb");
                IEBackupPathFSI addressBookImagesDatabaseFSI = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain", "Library/AddressBook/AddressBookImages.sqlitedb");

                // If the main database is absent from the backup or not on disk, the person, label
                // and group dictionaries stay null, and Persons and Groups return null.
                if (addressBookDatabaseFSI != null)
                {
                    String path = addressBookDatabaseFSI.LocalPath;
                    if (File.Exists(path))
                    {
                        // Persons must be loaded first: parseMultiValues and parseABGroups read
                        // _personsDict to attach values and members.
                        _personsDict = parseTableABPerson(path);
                        multiValueLabels = parseMultiValueLabels(path);
                        multiValueEntryLabels = parseMultiValueEntryLabels(path);
                        parseMultiValues(path);
                        _groupsDict = parseABGroups(path);
                    }
                }

                if (addressBookImagesDatabaseFSI != null)
                {
                    String path = addressBookImagesDatabaseFSI.LocalPath;
                    if (File.Exists(path))
                    {
                        parseThumbnails(path);
                    }
                }

                _parsingStatus = IEParsingStatus.Parsed;
            });
        }

        private Dictionary<UInt32, ABPerson> parseTableABPerson(string addressBookDBPath)
        {
            SQLiteConnection cn = null;
            SQLiteCommand cmd = null;
            SQLiteDataReader reader = null;

            Dictionary<UInt32, ABPerson> dict = new Dictionary<uint, ABPerson>();

            // When the table is missing, no connection is opened, the reader stays null and an
            // empty dictionary is returned.
            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABPerson"))
            {
                reader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABPerson", out cn, out cmd);
            }

            if (reader != null)
            {
                while (reader.Read())
                {
                    ABPerson person = new ABPerson(this);

                    person.ID = ParserUtilities.PolishRawSQLUInt(reader["ROWID"]);
                    person._firstName = ParserUtilities.ConvertSQLToString(reader["First"]);
                    person._lastName = ParserUtilities.ConvertSQLToString(reader["Last"]);
                    person._middleName = ParserUtilities.ConvertSQLToString(reader["Middle"]);
                    person._organization = ParserUtilities.ConvertSQLToString(reader["Organization"]);
                    person._note = ParserUtilities.ConvertSQLToString(reader["Note"]);
                    person._department = ParserUtilities.ConvertSQLToString(reader["Department"]);
                    person._kind = ParserUtilities.PolishRawSQLUInt(reader["Kind"]);
                    person._prefix = ParserUtilities.ConvertSQLToString(reader["Prefix"]);
                    person._suffix = ParserUtilities.ConvertSQLToString(reader["Suffix"]);

                    String bdayString = ParserUtilities.ConvertSQLToString(reader["Birthday"]);
                    try
                    {
                        double parseResult;
                        // Birthday is stored as seconds counted from 2001-01-01 00:00; for example
                        // 86400 gives 2001-01-02. Text that does not parse leaves _birthday at its
                        // default.
                        if (bdayString != null && double.TryParse(bdayString, out parseResult))
                        {
                            // AddSeconds throws for values that fall outside the DateTime range;
                            // the empty catch swallows that, so the birthday stays unset and the
                            // row is still kept.
                            person._birthday = new DateTime(2001, 1, 1, 0, 0, 0, 0).AddSeconds(parseResult);
                        }
                    }
                    catch (Exception)
                    {
                    }

                    person._jobTitle = ParserUtilities.ConvertSQLToString(reader["JobTitle"]);
                    person._nickName = ParserUtilities.ConvertSQLToString(reader["Nickname"]);
                    person._creationDate = ParserUtilities.ConvertSQLToString(reader["CreationDate"]);
                    person._modifiedDate = ParserUtilities.ConvertSQLToString(reader["ModificationDate"]);

                    // Rows with neither a Name nor an organization are dropped. Their IDs are then
                    // absent from the dictionary, so their multi-values, thumbnails and group
                    // memberships are skipped later.
                    if (person.Name != null || person._organization != null)
                    {
                        dict.Add(person.ID, person);
                    }
                }
            }

            // Only closes the connection when the table check succeeded and one was opened.
            if (cn != null)
            {
                cn.Close();
            }
            return dict;
        }


        #region Multivalues

        /// <summary>
        /// Returns every ABMultiValueEntry row as a flat list; parseMultiValues later groups them
        /// under their parent multi-value by parent_id.
        /// </summary>
        private List<ABMultiValueEntry> parseMultiValueEntries(string addressBookDBPath)
        {
            List<ABMultiValueEntry> multiValueEntries = new List<ABMultiValueEntry>();

            SQLiteConnection cn = null;
            SQLiteCommand cmd = null;
            SQLiteDataReader reader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABMultiValueEntry"))
            {
                reader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABMultiValueEntry", out cn, out cmd);
            }

            if (reader != null)
            {
                while (reader.Read())
                {
                    ABMultiValueEntry multiEntry = new ABMultiValueEntry(this);

                    // Marks the object as coming from the entry table rather than from
                    // ABMultiValue.
                    multiEntry.b_isMultiValueLabelEntry = true;

                    multiEntry.parentID = ParserUtilities.PolishRawSQLUInt(reader["parent_id"]);
                    multiEntry.key = ParserUtilities.PolishRawSQLUInt(reader["key"]);
                    multiEntry.value = ParserUtilities.ConvertSQLToString(reader["value"]);

                    multiValueEntries.Add(multiEntry);
                }
            }

            if (cn != null)
            {
                cn.Close();
            }
            return multiValueEntries;
        }

        private Dictionary<UInt32, String> parseMultiValueLabels(string addressBookDBPath)
        {
            Dictionary<UInt32, String> multiValueLabels = new Dictionary<UInt32, String>();

            SQLiteConnection cn = null;
            SQLiteCommand cmd = null;
            SQLiteDataReader reader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABMultiValueLabel"))
            {
                reader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABMultiValueLabel", out cn, out cmd);
            }

            if (reader != null)
            {
                // Keys are assigned by read order: the first row gets 1, the second 2, and so on.
                // The result therefore depends on the order in which the reader returns rows.
                UInt32 counter = 0;
                while (reader.Read())
                {
                    counter++;
                    UInt32 key = counter;
                    String value = ParserUtilities.ConvertSQLToString(reader["value"]);
                    // Strips the "_$!<" and ">!$_" wrappers, so "_$!<Home>!$_" becomes "Home".
                    // Values without the wrappers pass through unchanged.
                    value = value.Replace("_$!<", "").Replace(">!$_", "");
                    multiValueLabels.Add(key, value);
                }
            }

            if (cn != null)
            {
                cn.Close();
            }
            return multiValueLabels;
        }

        private Dictionary<UInt32, String> parseMultiValueEntryLabels(string addressBookDBPath)
        {
            Dictionary<UInt32, String> multiValueEntryLabels = new Dictionary<UInt32, String>();

            SQLiteConnection cn = null;
            SQLiteCommand cmd = null;
            SQLiteDataReader reader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABMultiValueEntryKey"))
            {
                reader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABMultiValueEntryKey", out cn, out cmd);
            }

            if (reader != null)
            {
                UInt32 counter = 0;
                while (reader.Read())
                {
                    counter++;
                    UInt32 key = counter;
                    String value = ParserUtilities.ConvertSQLToString(reader["value"]);
                    value = value.Replace("_$!<", "").Replace(">!$_", "");
                    multiValueEntryLabels.Add(key, value);
                }
            }

            if (cn != null)
            {
                cn.Close();
            }
            return multiValueEntryLabels;
        }


        /// <summary>
        /// Normalizes the number with removeSpecialCharsFromPhoneNumber, then walks persons in
        /// dictionary order. For each multi-value it compares the value first and then any attached
        /// entries, and returns the first person matched by phoneNumbersAreSame, or null when
        /// nothing matches.
        /// </summary>
        public ABPerson abPersonWithPhoneNumber(String phoneNumber)
        {
            // No people, no problem.
            if (phoneNumber == null || phoneNumber.Length <= 0 || _personsDict == null)
            {
                return null;
            }

            phoneNumber = IEBackupUtilities.removeSpecialCharsFromPhoneNumber(phoneNumber);

            foreach (var abPerson in _personsDict)
            {
                ABPerson person = abPerson.Value;
                foreach (ABMultiValue multiValue in person._multiValue)
                {
                    // The comparison is not limited to phone-type values; every multi-value of the
                    // person is compared.
                    String phoneNumberForPerson = multiValue.value.ToString();
                    if (IEBackupUtilities.phoneNumbersAreSame(phoneNumber, phoneNumberForPerson))
                    {
                        return person;
                    }
                    else
                    {
                        // multiEntries is null when the multi-value had its own value or no
                        // entries pointed at it (see getMultiEntriesForUID).
                        if (multiValue.multiEntries != null)
                        {
                            foreach (ABMultiValueEntry multiEntry in multiValue.multiEntries)
                            {
                                phoneNumberForPerson = multiEntry.value.ToString();
                                if (IEBackupUtilities.phoneNumbersAreSame(phoneNumber, phoneNumberForPerson))
                                {
                                    return person;
                                }
                            }
                        }
                    }
                }
            }

            return null;
        }

        #endregion

        /// <summary>
        /// Attaches thumbnail bytes and a decoded image to persons by record_id. Rows for IDs not
        /// in _personsDict, or with no data, are ignored. When several rows share a record_id, the
        /// last one read wins.
        /// </summary>
        private void parseThumbnails(string addressBookImagesDBPath)
        {
            SQLiteConnection cn = null;
            SQLiteCommand cmd = null;
            SQLiteDataReader reader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookImagesDBPath, "ABThumbnailImage"))
            {
                reader = ParserUtilities.SQLConnectCommandExecute(addressBookImagesDBPath, "ABThumbnailImage", out cn, out cmd);
            }

            if (reader != null)
            {
                while (reader.Read())
                {
                    UInt32 format = ParserUtilities.PolishRawSQLUInt(reader["format"]);
                    UInt32 recordID = ParserUtilities.PolishRawSQLUInt(reader["record_id"]);
                    byte[] imageBytes = ParserUtilities.PolishRawSQLByte(reader["data"]);

                    if (imageBytes != null && _personsDict.ContainsKey(recordID))
                    {
                        try
                        {
                            // The bytes are stored before decoding, so a decode failure still
                            // leaves _imageBytes set while _image is not.
                            _personsDict[recordID]._imageBytes = imageBytes;
                            // OnLoad makes the frame decode fully now, so it does not keep reading
                            // from the MemoryStream afterwards.
                            BitmapFrame frame = BitmapFrame.Create(new MemoryStream(imageBytes, 0, imageBytes.Length), BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                            _personsDict[recordID]._image = frame;
                        }
                        catch (Exception e)
                        {
                            // A bad image is logged and the loop continues with the next row.
                            LogViewer.LogEvent(String.Format("Error - Could not parse address book database thumbnails: {0}", e));
                        }
                    }
                }
            }

            if (cn != null)
            {
                cn.Close();
            }
        }

        /// <summary>
        /// Builds a dictionary keyed by group ROWID, plus a master group with ID 0 that holds every
        /// kept person. Membership comes from ABGroupMembers and is applied after all groups are
        /// read.
        /// </summary>
        private Dictionary<UInt32, ABGroup> parseABGroups(string addressBookDBPath)
        {
            Dictionary<UInt32, ABGroup> groupDict = new Dictionary<uint, ABGroup>();

            // Adding a pseudo group containing '(All)' participants
            ABGroup allGroup = new ABGroup();
            allGroup._name = "(All)";
            allGroup.ID = 0;
            allGroup.isMaster = true;
            // Copies the current person references, so this must run after _personsDict is filled.
            allGroup.members.AddRange(_personsDict.Values);
            groupDict.Add(allGroup.ID, allGroup);

            SQLiteConnection cn = null;
            SQLiteCommand cmd = null;
            SQLiteDataReader reader = null;
            SQLiteDataReader relReader2 = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABGroup"))
            {
                reader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABGroup", out cn, out cmd);
            }

            if (reader != null)
            {
                while (reader.Read())
                {
                    ABGroup group = new ABGroup();
                    group.ID = ParserUtilities.PolishRawSQLUInt(reader["ROWID"]);
                    group._name = ParserUtilities.ConvertSQLToString(reader["Name"]);
                    groupDict.Add(group.ID, group);
                }
            }

            if (cn != null)
            {
                cn.Close();
            }

            // Reuses cn and cmd for a second connection; the first one was already closed above,
            // so closing again below releases the membership connection.
            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABGroupMembers"))
            {
                relReader2 = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABGroupMembers", out cn, out cmd);
            }

            if (relReader2 != null)
            {
                while (relReader2.Read())
                {
                    UInt32 groupID = ParserUtilities.PolishRawSQLUInt(relReader2["group_id"]);
                    UInt32 memberID = ParserUtilities.PolishRawSQLUInt(relReader2["member_id"]);

                    // Links whose person was dropped or whose group does not exist are skipped
                    // silently.
                    if (_personsDict.ContainsKey(memberID) && groupDict.ContainsKey(groupID))
                    {
                        groupDict[groupID].members.Add(_personsDict[memberID]);
                    }
                }
            }

            if (cn != null)
            {
                cn.Close();
            }

            List<ABGroup> groupList = new List<ABGroup>();
            groupList.AddRange(groupDict.Values);

            return groupDict;
        }

        /// <summary>
        /// Linear scan over all entries. Returns null rather than an empty list when no entry has
        /// this parent, which callers test for. The ref parameters are only read.
        /// </summary>
        private List<ABMultiValueEntry> getMultiEntriesForUID(ref UInt32 thisUID, ref List<ABMultiValueEntry> multiEntries)
        {
            List<ABMultiValueEntry> multiValueEntriesForMultiValue = null;
            foreach (ABMultiValueEntry multiEntry in multiEntries)
            {
                if (multiEntry.parentID == thisUID)
                {
                    if (multiValueEntriesForMultiValue == null)
                    {
                        multiValueEntriesForMultiValue = new List<ABMultiValueEntry>();
                    }
                    multiValueEntriesForMultiValue.Add(multiEntry);
                }
            }
            return multiValueEntriesForMultiValue;
        }

        /// <summary>
        /// Loads all multi-value entries once, then reads ABMultiValue and appends each row to its
        /// owner's _multiValue. Runs after parseTableABPerson, since owners are looked up in
        /// _personsDict.
        /// </summary>
        private void parseMultiValues(string addressBookDBPath)
        {
            List<ABMultiValueEntry> multiValueEntries = parseMultiValueEntries(addressBookDBPath);

            SQLiteConnection cn = null;
            SQLiteCommand cmd = null;
            SQLiteDataReader reader = null;

            if (ParserUtilities.SQLDatabaseContainsTable(addressBookDBPath, "ABMultiValue"))
            {
                reader = ParserUtilities.SQLConnectCommandExecute(addressBookDBPath, "ABMultiValue", out cn, out cmd);
            }

            if (reader != null)
            {
                while (reader.Read())
                {
                    UInt32 personID = ParserUtilities.PolishRawSQLUInt(reader["record_id"]);

                    ABMultiValue multiValue = new ABMultiValue(this);
                    multiValue.UID = ParserUtilities.PolishRawSQLUInt(reader["UID"]);
                    multiValue.identifier = ParserUtilities.PolishRawSQLInt(reader["identifier"]);
                    multiValue.label = ParserUtilities.PolishRawSQLUInt(reader["label"]);
                    multiValue.propertyValue = ParserUtilities.PolishRawSQLInt(reader["property"]);
                    multiValue.value = ParserUtilities.ConvertSQLToString(reader["value"]);

                    // Entries are attached only when the multi-value carries no value of its own.
                    // With V values and E entries this costs about V×E comparisons in total.
                    if (multiValue.value == null || String.IsNullOrEmpty(multiValue.value.ToString()))
                    {
                        multiValue.multiEntries = getMultiEntriesForUID(ref multiValue.UID, ref multiValueEntries);
                    }

                    // Values whose record_id was not kept as a person are read and then discarded.
                    if (_personsDict.ContainsKey(personID))
                    {
                        _personsDict[personID]._multiValue.Add(multiValue);
                    }

                }
            }
            if (cn != null)
            {
                cn.Close();
            }
        }

        /// <summary>
        /// The file-system item for this parser is the address-book node of the backup root.
        /// </summary>
        public override IEFileSystemItem GetActiveFSI()
        {
            return _backupRootFSI.fsi_AddressBook;
        }
    }
}
