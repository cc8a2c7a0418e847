/*
 * Reads a calendar SQLite database from a device backup and turns it into event items, calendar
 * groups, recurrence data and alarms. BeginParsing finds the database file and hands its path to
 * parseCalendarBackup. That method builds a location lookup, reads event rows from "Event" (or the
 * older "CalendarItem" table) and sorts them by start date. It then calls loadCalGroups,
 * loadCalendarRecurrences and loadAlarms in that order. Those later steps change the item objects
 * already held in _allCalItems and _calItemsDict, so they must run after the event pass. Most read
 * errors are caught and logged or printed, which can leave results partly filled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SQLite;
using System.Drawing;
using System.IO;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Calendar
{
    class IECalendarDatabase : IEBackupParser, IEBackupParserProtocol
    {
        /// <summary>
        /// Recreated on each parseCalendarBackup call and sorted by start date once all rows are
        /// read; the same item objects are also held by _calItemsDict and the group child lists.
        /// </summary>
        private List<IECalendarEventItem> _allCalItems;
        private List<IECalendarGroup> _allCalGroups;
        /// <summary>
        /// Maps a Location row's ROWID to its title; consulted only when an event row has no
        /// readable "location" column.
        /// </summary>
        private Dictionary<int, string> locationDictionary;

        //for fast access
        private Dictionary<int, IECalendarEventItem> _calItemsDict = new Dictionary<int, IECalendarEventItem>();

        /// <summary>
        /// Returns the live list itself, not a copy; null until parseCalendarBackup has run.
        /// </summary>
        public List<IECalendarEventItem> CalendarItems
        {
            get
            {
                return this._allCalItems;
            }
        }

        /// <summary>
        /// Null until loadCalGroups runs, and that happens only after an event table has been read
        /// successfully.
        /// </summary>
        public List<IECalendarGroup> CalendarGroups
        {
            get
            {
                return this._allCalGroups;
            }
        }

        public IECalendarDatabase(IEBackupFSI backupRootFSI) : base(backupRootFSI)
        {
        }

        /// <summary>
        /// If the backup has no entry for this domain and relative path, nothing is parsed or
        /// logged and both lists stay null; a log entry is written only when the entry exists but
        /// its local file does not.
        /// </summary>
        public override void BeginParsing()
        {
            IEBackupPathFSI fsiCalendarDB = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain", "Library/Calendar/Calendar.sqlitedb");
            if (fsiCalendarDB != null)
            {
                string filePath = fsiCalendarDB.LocalPath;
                if (File.Exists(filePath))
                {
                    this.parseCalendarBackup(filePath);
                }
                else
                {
                    TorriVo.LogViewer.LogEvent("Calendar DB path not found");
                }
            }
        }

        /// <summary>
        /// Fills the lookup from the "Location" table. If the table is absent, the dictionary is
        /// left empty rather than null. Any exception, such as a repeated ROWID key in Add, is
        /// swallowed and keeps the entries read up to that point.
        /// </summary>
        private void parseLocationDictionary(string calendarDBPath)
        {
            locationDictionary = null;

            try
            {
                locationDictionary = new Dictionary<int, string>();
                SQLiteConnection cnCalEvent = null;
                SQLiteCommand cmdCalEvent = null;
                SQLiteDataReader SQLreaderCalEvent = null;

                if (ParserUtilities.SQLDatabaseContainsTable(calendarDBPath, "Location"))
                {
                    SQLreaderCalEvent = ParserUtilities.SQLConnectCommandExecute(calendarDBPath, "Location", out cnCalEvent, out cmdCalEvent);
                }
                
                if (SQLreaderCalEvent != null)
                {
                    while (SQLreaderCalEvent.Read())
                    {
                        locationDictionary.Add(ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["ROWID"]), ParserUtilities.ConvertSQLToString(SQLreaderCalEvent["title"]));
                    }
                }
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Every event field is read from the current reader row. Optional columns are wrapped in
        /// their own try blocks so that a schema lacking them still yields items with default
        /// values.
        /// </summary>
        public void parseCalendarBackup(string calendarDBPath)
        {
            _allCalItems = new List<IECalendarEventItem>();
            parseLocationDictionary(calendarDBPath);


            try
            {
                SQLiteConnection cnCalEvent = null;
                SQLiteCommand cmdCalEvent = null;
                SQLiteDataReader SQLreaderCalEvent = null;

                // Newer databases hold events in "Event"; "CalendarItem" is tried only when no
                // reader was obtained from "Event".
                if (ParserUtilities.SQLDatabaseContainsTable(calendarDBPath, "Event"))
                {
                    SQLreaderCalEvent = ParserUtilities.SQLConnectCommandExecute(calendarDBPath, "Event", out cnCalEvent, out cmdCalEvent);
                }
                if (SQLreaderCalEvent == null)
                {
                    //try this for earlier versions of the calendar
                    if (ParserUtilities.SQLDatabaseContainsTable(calendarDBPath, "CalendarItem"))
                    {
                        SQLreaderCalEvent = ParserUtilities.SQLConnectCommandExecute(calendarDBPath, "CalendarItem", out cnCalEvent, out cmdCalEvent);
                    }
                }


                if (SQLreaderCalEvent != null)
                {
                    while (SQLreaderCalEvent.Read())
				{
                        IECalendarEventItem item = new IECalendarEventItem();

                        // ROWID is the key that links an item to _calItemsDict, to Recurrence rows
                        // and to Alarm rows.
                        item.ROWID = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["ROWID"]);
                        item._dateStart = ParserUtilities.PolishSQLDate(SQLreaderCalEvent["start_date"]);
                        item._dateEnd = ParserUtilities.PolishSQLDate(SQLreaderCalEvent["end_date"]);

                        // Only the stored value 1 marks an all-day event; 0, other numbers or
                        // whatever PolishRawSQLInt returns for null count as timed.
                        item._isAllDayEvent = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["all_day"]) == 1;
                        item._url = ParserUtilities.ConvertSQLToString(SQLreaderCalEvent["url"]);
                        
                        try
                        {
                            // has_recurrences is missing in some schemas; reading a missing column
                            // throws, which leaves _isRepeating at its default.
                            item._isRepeating = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["has_recurrences"]) == 1;
                        }
                        catch { }
                        // All-day events keep the dates exactly as read above; only timed events
                        // are read again and shifted with ToLocalTime.
                        if (!item._isAllDayEvent)
                        {
                            // for non-"All Day" entries we need to convert the time to the proper timezone; database time is stored in UTC time by default
                            item._dateStart = ParserUtilities.PolishSQLDate(SQLreaderCalEvent["start_date"]).ToLocalTime();
                            item._dateEnd = ParserUtilities.PolishSQLDate(SQLreaderCalEvent["end_date"]).ToLocalTime();
                        }
                        //decipher the summary and location
                        item._summary = ParserUtilities.ConvertSQLToString(SQLreaderCalEvent["summary"]);

                        // parse out entity-type
                        try
                        {
                            // entity_type may be absent, in which case EntityType keeps its
                            // default.
                            item.EntityType = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["entity_type"]);
                        }
                        catch { }

                        try
                        {
                            // The inline "location" column is used when it exists. When it
                            // doesn't, the read throws and the fallback takes location_id as a key
                            // into locationDictionary. For example, location_id 7 picks up the
                            // title stored under Location ROWID 7. An id with no entry leaves
                            // _location unset.
                            item._location = ParserUtilities.ConvertSQLToString(SQLreaderCalEvent["location"]);
                        }
                        catch (Exception)
                        {
                            try
                            {
                                if (locationDictionary != null)
                                {
                                    int locationId = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["location_id"]);
                                    if (locationDictionary.ContainsKey(locationId))
                                    {
                                        item._location = locationDictionary[locationId];
                                    }
                                }
                            }
                            catch (Exception) { }
                        }

                        // calendar_id, read next, is kept as a string so it can match the group
                        // IDs that loadCalGroups builds from Calendar ROWIDs with ToString.
                        item._description = ParserUtilities.ConvertSQLToString(SQLreaderCalEvent["description"]);

                        //get the group ID of this event item
                        item._calendarGroupID = ParserUtilities.ConvertSQLToString(SQLreaderCalEvent["calendar_id"]);
                        
                        //finally, add it to the list of cal items
                        this._allCalItems.Add(item);
                        
                        // add it to the dictionary for fast access
                        _calItemsDict.Add(item.ROWID, item);
                    }
                    // Reached only once every row has been read. If _calItemsDict.Add meets a
                    // repeated ROWID it throws, which skips the close, the sort and all later
                    // loads and ends in the catch below.
                    cnCalEvent.Close();
                    // Sorts ascending by DateStart. List.Sort is not stable, so events with the
                    // same start time may come out in any order.
                    this._allCalItems.Sort(delegate(IECalendarEventItem p1, IECalendarEventItem p2)
                    {
                        return p1.DateStart.CompareTo(p2.DateStart);
                    });

                    // Groups are built after the sort, so "(All)" and each group list their items
                    // in start order. Recurrences and alarms are attached afterwards to the same
                    // item objects, so they appear through the groups as well.
                    loadCalGroups(calendarDBPath);

                    //finally, load the recurrences
                    loadCalendarRecurrences(calendarDBPath);
                    
                    //and also load other stuff
                    loadAlarms(calendarDBPath);
                }
	            }
            catch (Exception ex)
            {
                // Logged and swallowed; whatever items were added before the failure stay in
                // _allCalItems.
                TorriVo.LogViewer.LogEvent(TorriVo.LogType.Detailed, "Error parsing calendar events database.  " + ex.ToString());
                return;
            }
        }

        /// <summary>
        /// Prefers separate color_r/color_g/color_b columns. If any of them is missing, the read
        /// throws and it falls back to a "#RRGGBB" string in "color". For example, "#FF8000" gives
        /// 255, 128, 0. The Length &gt; 6 check keeps the three Substring calls in range. The
        /// values are dynamic so that both int and UInt16 results pass through the same range
        /// check.
        /// </summary>
        private Color colorFromDatabase(ref SQLiteDataReader SQLreader)
        {
            dynamic red = 0;
            dynamic green = 0;
            dynamic blue = 0;
            try
            {
                red = ParserUtilities.PolishRawSQLInt(SQLreader["color_r"]);
                green = ParserUtilities.PolishRawSQLInt(SQLreader["color_g"]);
                blue = ParserUtilities.PolishRawSQLInt(SQLreader["color_b"]);
            }
            catch (Exception)
            {
                //try to parse as a string
                try
                {
                    string color = ParserUtilities.ConvertSQLToString(SQLreader["color"]); //hex string like "#FF0000"
                    if (color != null && color.Length > 6)
                    {
                        red = UInt16.Parse(color.Substring(1, 2), System.Globalization.NumberStyles.HexNumber);
                        green = UInt16.Parse(color.Substring(3, 2), System.Globalization.NumberStyles.HexNumber);
                        blue = UInt16.Parse(color.Substring(5, 2), System.Globalization.NumberStyles.HexNumber);
                    }
                }
                catch (Exception) { }
            }
            try
            {
                // Any channel outside 0–255, such as a stored -1, gives Color.Black, as does any
                // failure above that left the values at 0… actually a failure above leaves the
                // values at 0, which is also black.
                if (red >= 0 && red < 256 && green >= 0 && green < 256 && blue >= 0 && blue < 256)
                {
                    return Color.FromArgb((int)red, (int)green, (int)blue);
                }
            }
            catch (Exception) { }
            return Color.Black;
        }

        /// <summary>
        /// The missing-file exception is thrown outside the try. Called from parseCalendarBackup,
        /// it lands in that method's catch. Each Recurrence row is copied onto the item whose ROWID
        /// equals the row's owner; rows with no matching item are ignored. A second row for the
        /// same event overwrites the first.
        /// </summary>
        public void loadCalendarRecurrences(string calendarDBPath)
        {
            if (!File.Exists(calendarDBPath))
            {
                throw new ApplicationException("Calendar database was not found.");
            }

            try
            {
                SQLiteConnection cnCalEvent = null;
                SQLiteCommand cmdCalEvent = null;
                SQLiteDataReader SQLreaderCalEvent = null;
                if (ParserUtilities.SQLDatabaseContainsTable(calendarDBPath, "Recurrence"))
                {
                    SQLreaderCalEvent = ParserUtilities.SQLConnectCommandExecute(calendarDBPath, "Recurrence", out cnCalEvent, out cmdCalEvent);
                }

                if (SQLreaderCalEvent != null)
                {
                    while (SQLreaderCalEvent.Read())
                    {
                        
                        int ownerId; 
                        // NOTE: "owner_id" was renamed to event_id in newer databases
                        try
                        {
                            // A missing column throws, so the catch retries with event_id for
                            // databases using the newer column name.
                            ownerId = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["owner_id"]);
                        }
                        catch (Exception) 
                        {
                            ownerId = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["event_id"]);
                        }

                        int myFrequency = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["frequency"]);
                        int myInterval = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["interval"]);
                        DateTime myEndDate = ParserUtilities.PolishSQLDate(SQLreaderCalEvent["end_date"]).ToLocalTime();
                                    
                        //quick for loop to scan through items and add the recurrences to those whose rowids match this ownerID
                        foreach (IECalendarEventItem item in CalendarItems)
                        {
                            if (item.ROWID == ownerId)
                            {
                                    item.RawFrequency = myFrequency;
                                    item.RawInterval = myInterval;
                                    item._frequencyDateEnd = myEndDate;
                                    break;
                            }
                        }

                        
                    }

                }

            }
            catch (Exception ex)
            {
                // Printed to the console rather than the log viewer; items matched before the
                // failure keep their recurrence values.
                Console.WriteLine("Error parsing recurrences. " + ex.ToString());
            }
        }

        /// <summary>
        /// Builds a dictionary of groups keyed by the Calendar ROWID string, then builds the group
        /// list. The list starts with an "(All)" group holding every item, followed by the database
        /// groups filled by matching calendar_id. Groups left with no children, including "(All)"
        /// when there are no items, are then removed.
        /// </summary>
        public void loadCalGroups(string calendarDBPath)
        {
            if (!File.Exists(calendarDBPath))
            {
                throw new ApplicationException("Calendar database was not found.");
            }

            Dictionary<string, IECalendarGroup> dic = new Dictionary<string, IECalendarGroup>();
            SQLiteConnection cnCalEvent;
            SQLiteCommand cmdCalEvent;
            SQLiteDataReader SQLreaderCalEvent;

            try
            {
                cnCalEvent = null;
                cmdCalEvent = null;
                SQLreaderCalEvent = null;
                
                if (ParserUtilities.SQLDatabaseContainsTable(calendarDBPath, "Calendar"))
                {
                    SQLreaderCalEvent = ParserUtilities.SQLConnectCommandExecute(calendarDBPath, "Calendar", out cnCalEvent, out cmdCalEvent);
                }

                if (SQLreaderCalEvent != null)
                {
                    while (SQLreaderCalEvent.Read())
                    {
                        IECalendarGroup group = new IECalendarGroup();

                        // this is not stored anywhere - we grab it from the database ROWID
                        try
                        {
                            // A NULL ROWID becomes an empty-string ID, so such a group can only
                            // match events whose calendar_id converts to "".
                            object objId = SQLreaderCalEvent["ROWID"];
                            if (object.ReferenceEquals(objId, DBNull.Value)) {
                                objId = "";
                            }
                            group._ID = (string)objId.ToString();
                        }
                        catch (Exception) { }

                        group._name = ParserUtilities.ConvertSQLToString(SQLreaderCalEvent["title"]);
                        group._displayOrder = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["display_order"]);

                        group._color = colorFromDatabase(ref SQLreaderCalEvent);

                        // When two rows share an ID, the first one read is kept and the later ones
                        // are dropped.
                        if (!dic.ContainsKey(group._ID) & group._ID != null)
                        {
                            dic.Add(group._ID, group);
                        }
                    }
                }
                // When no Calendar table exists, cnCalEvent is still null here, so this step ends
                // in the catch below. Group building further down still runs, with an empty
                // dictionary.
                cnCalEvent.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error parsing calendar. " + ex.ToString());
            }

            // Built outside the try, so after this call CalendarGroups is never null, even when
            // reading the Calendar table failed.
            _allCalGroups = new List<IECalendarGroup>();
            // add on the "(ALL)" group
            IECalendarGroup allGroup = new IECalendarGroup();
            allGroup._name = "(All)";
            allGroup._isAllGroup = true;
            // The children are the same objects held in _allCalItems, not copies.
            allGroup._children.AddRange(_allCalItems);
            _allCalGroups.Add(allGroup);


            
            foreach (IECalendarEventItem item in _allCalItems)
            {
                // Items whose calendar_id matches no group appear only under "(All)".
                if (dic.ContainsKey(item._calendarGroupID))
                {
                    dic[item._calendarGroupID]._children.Add(item);
                }
            }


            // next, add all the other groups, but only if they have children
            foreach (KeyValuePair<string, IECalendarGroup> pair in dic)
            {
                // Every group is added here regardless of size; childless ones are dropped in the
                // next block, and groups keep the dictionary's enumeration order.
                _allCalGroups.Add(pair.Value);
            }

            // finally, remove any empty groups
            {
                // Empty groups are collected first and removed afterwards, because removing from
                // _allCalGroups while enumerating it would throw InvalidOperationException.
                List<IECalendarGroup> emptyGroups = new List<IECalendarGroup>();
                foreach (IECalendarGroup group in _allCalGroups)
                {
                    if (group._children.Count == 0)
                    {
                        emptyGroups.Add(group);
                    }
                }

                foreach (IECalendarGroup group in emptyGroups)
                {
                    if (_allCalGroups.Contains(group))
                    {
                        _allCalGroups.Remove(group);
                    }
                }
            }


        }
        
        /// <summary>
        /// Attaches each Alarm row to its event through _calItemsDict. The owner comes from
        /// owner_id, or from entity_id when that column is missing. Trigger date and interval are
        /// nullable, so an alarm may carry only one of them. Alarms whose owner isn't a loaded
        /// event are discarded.
        /// </summary>
        private void loadAlarms(string calendarDBPath)
        {
            try
            {
                
                SQLiteConnection cnCalEvent = null;
                SQLiteCommand cmdCalEvent = null;
                SQLiteDataReader SQLreaderCalEvent = null;

                if (ParserUtilities.SQLDatabaseContainsTable(calendarDBPath, "Alarm"))
                {
                    SQLreaderCalEvent = ParserUtilities.SQLConnectCommandExecute(calendarDBPath, "Alarm", out cnCalEvent, out cmdCalEvent);
                }
                if (SQLreaderCalEvent != null)
                {
                    while (SQLreaderCalEvent.Read())
                    {
                        IECalendarAlarm ala = new IECalendarAlarm();
                        try
                        {
                            ala.OwnerID = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["owner_id"]);
                        }
                        catch (Exception)
                        {
                            ala.OwnerID = ParserUtilities.PolishRawSQLInt(SQLreaderCalEvent["entity_id"]);
                        }
                        ala.TriggerDate = ParserUtilities.PolishSQLDateOrNull(SQLreaderCalEvent["trigger_date"]);
                        ala.TriggerInterval = ParserUtilities.PolishRawSQLIntOrNull(SQLreaderCalEvent["trigger_interval"]);

                        if (_calItemsDict.ContainsKey(ala.OwnerID))
                        {
                            _calItemsDict[ala.OwnerID].Alarms.Add(ala);
                        }

                        
                    }
                }
                // With no Alarm table, cnCalEvent is still null here, and this step ends in the
                // catch below without any effect on the alarms already attached.
                cnCalEvent.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error parsing calendar. " + ex.ToString());
            }
        }

        /// <summary>
        /// The node returned is the backup root's calendar entry, not the database file's path
        /// node.
        /// </summary>
        public override IEFileSystemItem GetActiveFSI()
        {
            return _backupRootFSI.fsi_Calendar;
        }

    }
}
