using Humanizer;
using iExplorer.Utilities;
using PGK.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.Common;
using System.Data.SQLite;
using System.Drawing;
using System.IO;
using System.Linq;

namespace iExplorer.Database_Parsing.Backups.Calendar
{
    /// <summary>
    /// Parses the Calendar database of a backup and publishes the results through two bindable list
    /// properties, which stay null until a parse finds the database file.
    /// </summary>
    public class IECalendarDatabase : IEBackupParser, IEBackupParserProtocol, INotifyPropertyChanged
    {
        public List<CalendarItem> CalendarItems
        {
            get { return calendarItems; }
            private set
            {
                // Reference equality on the list, so assigning the same list instance raises no
                // notification.
                if (Equals(calendarItems, value))
                {
                    return;
                }

                calendarItems = value;
                OnPropertyChanged("CalendarItems");
            }
        }

        public List<IECalendar> CalendarGroups
        {
            get { return calendarGroups; }
            private set
            {
                if (Equals(calendarGroups, value))
                {
                    return;
                }

                calendarGroups = value;
                OnPropertyChanged("CalendarGroups");
            }
        }

        private List<CalendarItem> calendarItems;
        private List<IECalendar> calendarGroups;

        /// <summary>
        /// Parsing does not start here; callers must invoke BeginParsing.
        /// </summary>
        public IECalendarDatabase(IEBackupFSI backupRootFSI) : base(backupRootFSI)
        {
        }

        public override void BeginParsing()
        {
            // Resolves the domain plus relative path to a local cached copy of the backup file; a
            // null result means the backup holds no such file.
            string calDBPath = BackupRootFSI.GetCachedBackupFile(
                "HomeDomain",
                "Library/Calendar/Calendar.sqlitedb");
            // When the database is absent, parsing ends quietly and both list properties stay
            // null.
            if (calDBPath == null || !File.Exists(calDBPath))
            {
                return;
            }

            ReadCalendarDB(calDBPath);
        }

        private void ReadCalendarDB(string dbPath)
        {
            // One connection serves every table read below and is disposed when the block ends,
            // after all rows are materialised into lists.
            using (SQLiteConnection conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(dbPath)))
            {
                conn.Open();

                var items = ReadCalendarItems(conn);
                // Published before locations, recurrences and alarms are attached, so the
                // notification fires first; the later attachments change the same item objects
                // without raising another notification.
                CalendarItems = items;

                var locations = ReadLocations(conn);
                // Each item keeps only the first location whose owner id matches its ROWID, or
                // null if none does; the search is linear per item.
                items.ForEach(i => i.LocationObj = locations.Where(l => i.ROWID == l.ItemOwnerId).FirstOrDefault());

                var recurrences = ReadRecurrences(conn);
                // Same one-to-one join as locations; any extra recurrence rows for an item are
                // ignored.
                items.ForEach(i => i.RecurrenceObj = recurrences.Where(r => i.ROWID == r.OwnerId).FirstOrDefault());

                var alarms = ReadAlarms(conn);
                // Alarms are one-to-many, so every matching alarm is appended rather than just the
                // first.
                items.ForEach(i => i.Alarms.AddRange(alarms.Where(a => i.ROWID == a.OwnerId)));

                var groups = ReadGroups(conn, items);
                groups.ForEach(g =>
                {
                    // Deferred query: it is enumerated twice, once to fill Children and once to
                    // set each item's Parent back-reference.
                    var gItems = items.Where(i => i.CalendarGroupId == g.ID); 
                    g.Children.AddRange(gItems);
                    gItems.ForEach(i => i.Parent = g);
                });

                // Groups with no matching items are left out. Items whose group id matches no
                // group keep a null Parent.
                CalendarGroups = groups.Where(g => g.Children.Any()).ToList();
            }
        }

        private List<CalendarItem> ReadCalendarItems(SQLiteConnection conn)
        {
            var items = new List<CalendarItem>();

            // Prefers a table named Event and falls back to CalendarItem; the table name only ever
            // comes from these two literals, so interpolating it into the SQL is bounded.
            string calTblName =
                SQLiteHelper.TableExists("Event", conn) ? "Event" :
                SQLiteHelper.TableExists("CalendarItem", conn) ? "CalendarItem" : null;
            // With neither table present the result is an empty list, so later joins and grouping
            // produce no groups.
            if (calTblName == null)
            {
                return items;
            }

            using (SQLiteCommand cmd = new SQLiteCommand($"SELECT * FROM {calTblName}", conn))
            using (SQLiteDataReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    // Each row is copied into a dictionary so the item can read columns lazily
                    // after the reader is closed.
                    items.Add(new CalendarItem(BackupRootFSI, SQLiteHelper.RowToDictionaryDT(reader)));
                }
            }

            return items;
        }

        private IEnumerable<CalendarLocation> ReadLocations(SQLiteConnection conn)
        {
            var rems = new List<CalendarLocation>();
            // A missing table yields an empty list, which leaves every item's LocationObj null.
            if (!SQLiteHelper.TableExists("Location", conn))
            {
                return rems;
            }

            using (SQLiteCommand cmd = new SQLiteCommand("SELECT * FROM Location", conn))
            using (SQLiteDataReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    rems.Add(new CalendarLocation(BackupRootFSI, SQLiteHelper.RowToDictionaryDT(reader)));
                }
            }

            return rems;
        }

        public List<CalendarRecurrence> ReadRecurrences(SQLiteConnection conn)
        {
            var recs = new List<CalendarRecurrence>();
            // A missing table yields an empty list, leaving every RecurrenceObj null.
            if (!SQLiteHelper.TableExists("Recurrence", conn))
            {
                return recs;
            }

            using (SQLiteCommand cmd = new SQLiteCommand("SELECT * FROM Recurrence", conn))
            using (SQLiteDataReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    recs.Add(new CalendarRecurrence(BackupRootFSI, SQLiteHelper.RowToDictionaryDT(reader)));
                }
            }

            return recs;
        }

        /// <summary>
        /// Builds one IECalendar per row of the Calendar table; items are attached by the caller
        /// afterwards.
        /// </summary>
        public List<IECalendar> ReadGroups(SQLiteConnection conn, IEnumerable<CalendarItem> calItems)
        {
            var rems = new List<IECalendar>();
            if (!SQLiteHelper.TableExists("Calendar", conn))
            {
                return rems;
            }

            using (SQLiteCommand cmd = new SQLiteCommand("SELECT * FROM Calendar", conn))
            using (SQLiteDataReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    rems.Add(new IECalendar(SQLiteHelper.RowToDictionaryDT(reader)));
                }
            }

            return rems;
        }

        private List<CalendarAlarm> ReadAlarms(SQLiteConnection conn)
        {
            var rems = new List<CalendarAlarm>();
            // A missing table yields an empty list, so every item keeps an empty Alarms list.
            if (!SQLiteHelper.TableExists("Alarm", conn))
            {
                return rems;
            }

            using (SQLiteCommand cmd = new SQLiteCommand("SELECT * FROM Alarm", conn))
            using (SQLiteDataReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    rems.Add(new CalendarAlarm(SQLiteHelper.RowToDictionaryDT(reader)));
                }
            }

            return rems;
        }

        public override FileSystemItem GetActiveFSI()
        {
            return BackupRootFSI.fsi_Calendar;
        }

        /// <summary>
        /// The attribute applies to the compiler-generated backing field, keeping subscribed
        /// handlers out of serialization.
        /// </summary>
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate first keeps the null check and the invoke on the same value if
            // a handler unsubscribes in between.
            var changed = PropertyChanged;
            if (changed != null)
            {
                changed(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }

    /// <summary>
    /// Read-only view over one calendar row; most properties read the dictionary on every access,
    /// so a column missing from the row throws KeyNotFoundException when its property is read.
    /// </summary>
    public class CalendarItem
    {
        private Dictionary<string, object> DBRow { get; set; }
        private IEBackupFSI BackupFSI { get; set; }

        /// <summary>
        /// Filled by ReadCalendarDB after construction; starts empty so the ICal conversions can
        /// test it without a null check.
        /// </summary>
        public List<CalendarAlarm> Alarms { get; private set; } = new List<CalendarAlarm>();

        public CalendarItem(IEBackupFSI backupFSI, Dictionary<string, object> dbRow)
        {
            BackupFSI = backupFSI;
            DBRow = dbRow;

        }

        public IECalendar Parent { get; set; }

        // Raw Row Data
        public long ROWID { get { return (long)DBRow["ROWID"]; } }
        public long CalendarGroupId { get { return (long)DBRow["calendar_id"]; } } 
        /// <summary>
        /// A null or unrecognised all_day value is treated as not all-day.
        /// </summary>
        public bool IsAllDay { get { return SQLiteHelper.SqlBool(DBRow["all_day"]) ?? false; } }
        public DateTime? DateStart { get { return SQLiteHelper.SqlDateOrNullFrom2001(DBRow["start_date"]); } }
        public DateTime? DateEnd { get { return SQLiteHelper.SqlDateOrNullFrom2001(DBRow["end_date"]); } }
        public string DateAndTimeStartStr
        {
            get
            {
                if (IsAllDay)
                {
                    // For all-day items this returns only the start date.
                    return DateStart?.ToShortDateString() ?? "";
                }
                else
                {
                    // A missing start or DateTime.MinValue both produce an empty string; otherwise
                    // the short date and time are joined with a comma and a space.
                    if (DateStart != null && DateStart != DateTime.MinValue)
                    {
                        return DateStart?.ToShortDateString() + ", " + DateStart?.ToShortTimeString();
                    }
                }
                return "";
            }
        }
        public string DateAndTimeEndStr
        {
            get
            {
                if (IsAllDay)
                {
                    // All-day items show only the end date, mirroring the start string.
                    return DateEnd?.ToShortDateString() ?? "";
                }
                else
                {
                    if (DateEnd != null && DateEnd != DateTime.MinValue)
                    {
                        return DateEnd?.ToShortDateString() + ", " + DateEnd?.ToShortTimeString();
                    }
                }
                return "";
            }
        }
        public string URL { get { return DBRow["url"]?.ToString() ?? ""; } }
        public string Summary { get { return DBRow["summary"]?.ToString(); } } 
        public string Description { get { return DBRow["description"]?.ToString(); } }
        /// <summary>
        /// All-day wins over any stored times. Otherwise the end minus the start is humanized: a
        /// 10:00 start and an 11:30 end pass a 1:30 TimeSpan to Humanizer. If either date is
        /// missing the result is empty.
        /// </summary>
        public string DurationString
        {
            get
            {
                if (IsAllDay) { return "All Day"; }
                if (DateStart != null && DateEnd != null)
                {
                    return (DateEnd.Value - DateStart.Value).Humanize();
                }
                return "";
            }
        }
        public bool? IsRepeating { get { return SQLiteHelper.SqlBool(DBRow["has_recurrences"]); } }
        public string IsRepeatingString
        {
            get
            {
                // Null (unknown) and false both read as "No".
                return IsRepeating == true ? "Yes" : "No";
            }
        }
        /// <summary>
        /// Unlike the other columns this is guarded with ContainsKey, so schemas without
        /// entity_type give null rather than throwing.
        /// </summary>
        public long? EntityType { get { return DBRow.ContainsKey("entity_type") ? SQLiteHelper.SqlLong(DBRow["entity_type"]) : null; } }

        public CalendarRecurrence RecurrenceObj { get; set; }
        public CalendarLocation LocationObj { get; set; }

        // ICalNet
        public Ical.Net.Event ICalNetEvent
        {
            // Builds a new Event on each access. Missing dates become DateTime.MinValue tagged
            // with the UTC time zone id instead of being omitted.
            get
            {
                Ical.Net.Event calEvent = new Ical.Net.Event()
                {
                    Summary = this.Summary,
                    Description = this.Description,
                    DtStart = new Ical.Net.DataTypes.CalDateTime(DateStart ?? DateTime.MinValue, "UTC"),
                    DtEnd = new Ical.Net.DataTypes.CalDateTime(DateEnd ?? DateTime.MinValue, "UTC"),
                    IsAllDay = this.IsAllDay,
                    Location = LocationObj?.Title
                };

                if (RecurrenceObj != null)
                {
                    calEvent.RecurrenceRules = RecurrenceObj.ICalNetRecurrenceRules.Cast<Ical.Net.Interfaces.DataTypes.IRecurrencePattern>().ToList();
                }

                if (this.Alarms.Any())
                {
                    // Each alarm converts itself; the list order is kept.
                    this.Alarms.Select(a => a.ICalNetAlarm).ForEach(a => calEvent.Alarms.Add(a));
                }

                return calEvent;
            }
        }

        public Ical.Net.Todo ICalNetTodo
        {
            get
            {
                Ical.Net.Todo calTodo = new Ical.Net.Todo()
                {
                    Summary = this.Summary,
                    Description = this.Description,
                    DtStart = new Ical.Net.DataTypes.CalDateTime(DateStart ?? DateTime.MinValue, "UTC"),
                    Location = LocationObj?.Title
                };

                if (RecurrenceObj != null)
                {
                    calTodo.RecurrenceRules = RecurrenceObj.ICalNetRecurrenceRules.Cast<Ical.Net.Interfaces.DataTypes.IRecurrencePattern>().ToList();
                }

                if (this.Alarms.Any())
                {
                    this.Alarms.Select(a => a.ICalNetAlarm).ForEach(a => calTodo.Alarms.Add(a));
                }

                return calTodo;
            }
        }

        //InfragisticsAdapter
        public string StartInfoText
        {
            get
            {
                // For timed items that span midnight, the full start date and time are shown with
                // a "from" prefix; all other items show only the long start date.
                if (!IsAllDay)
                {
                    // Only show date as well if there is a date change
                    if (AdjustedStart.Date != AdjustedEnd.Date)
                    {
                        return $"from {AdjustedStart}";
                    }
                }
                return AdjustedStart.ToLongDateString();
            }
        }

        public string EndInfoText
        {
            get
            {
                // All-day items show a fixed label instead of times; timed items show times only,
                // unless start and end fall on different dates.
                if (IsAllDay)
                {
                    return "All Day";
                }

                // Only show date as well if there is a date change
                if (AdjustedStart.Date != AdjustedEnd.Date)
                {
                    return $"to {AdjustedEnd}";
                }
                return $"{AdjustedStart.ToShortTimeString()} to {AdjustedEnd.ToShortTimeString()}";
            }
        }

        public string CalendarInfoText => Parent?.Name ?? "(None)";
        /// <summary>
        /// All-day values are used as stored while timed values go through ToLocalTime, so all-day
        /// items are not shifted across a date boundary.
        /// </summary>
        public DateTime AdjustedStart => IsAllDay ? Start : Start.ToLocalTime();
        public DateTime AdjustedEnd => IsAllDay ? End : End.ToLocalTime();
        public Infragistics.DateRange StartEndRange => new Infragistics.DateRange(AdjustedStart, AdjustedEnd);
        /// <summary>
        /// Null rather than empty when no recurrence or frequency text exists; e.g. a frequency
        /// text of "Weekly" gives "repeats weekly".
        /// </summary>
        public string RecurrenceInfoText => !String.IsNullOrEmpty(RecurrenceObj?.FrequencyToString) ? $"repeats {RecurrenceObj.FrequencyToString.ToLower()}" : null;

        public Infragistics.Controls.Schedules.ActivityType ActivityType
        {
            get
            {
                // Entity type 3 maps to a task; any other value, including a missing column, maps
                // to an appointment.
                return EntityType == 3 ? Infragistics.Controls.Schedules.ActivityType.Task : Infragistics.Controls.Schedules.ActivityType.Appointment;
            }
        }
        
        public string Categories => null;
        /// <summary>
        /// All-day items span exactly one day from the start, e.g. a midnight start ends at the
        /// next midnight. Timed items with no end date end at their start, giving zero length.
        /// </summary>
        public DateTime End => IsAllDay ? Start.AddDays(1) : (DateEnd ?? Start);
        public string EndTimeZone => null;
        public string Id => ROWID.ToString();
        public bool IsLocation => false;
        /// <summary>
        /// Fixed values for the schedule adapter: items are locked and carry no reminders,
        /// variances or time-zone ids.
        /// </summary>
        public bool? IsLocked => true;
        public bool IsMeetingRequest => false;
        public bool IsNewVariance => false;
        public bool IsOccurrenceDeleted => false;
        public bool IsTimeZoneNeutral => IsAllDay;
        public bool? IsVisible => null;
        public string Location => LocationObj?.Title;
        public DateTime? MaxOccurrenceDateTime => null;
        public DateTime OriginalOccurrenceEnd => DateTime.MinValue;
        public DateTime OriginalOccurrenceStart => DateTime.MinValue;
        public string OwningCalendarId => CalendarGroupId.ToString();
        /// <summary>
        /// Matches IECalendar.OwningResourceId so items and their calendars resolve to the same
        /// resource.
        /// </summary>
        public string OwningResourceId => "DefaultUser";
        public Infragistics.Controls.Schedules.RecurrenceBase Recurrence => RecurrenceObj?.DateRecurrenceObj;
        public int RecurrenceVersion => 0;
        public string Reminder => null;
        public bool ReminderEnabled => false;
        public TimeSpan ReminderInterval => TimeSpan.Zero;
        public string RootActivityId => null;
        /// <summary>
        /// A missing start date becomes DateTime.MinValue, which the string properties above treat
        /// as "no date".
        /// </summary>
        public DateTime Start => DateStart ?? DateTime.MinValue;
        public string StartTimeZone => null;
        public string Subject => Summary;
        public string To => null;
        public string UnmappedProperties => null;
        public long VariantProperties => 0;
    }

    /// <summary>
    /// Bindable wrapper over one Calendar table row, holding the items attached to it by
    /// IECalendarDatabase.
    /// </summary>
    public class IECalendar : INotifyPropertyChanged
    {
        private Dictionary<string, object> DBRow
        {
            get { return m_DBRow; }
            set
            {
                // Every derived property reads from the row, so replacing it notifies all of them,
                // both ID spellings included.
                if (Equals(m_DBRow, value))
                {
                    return;
                }

                m_DBRow = value;
                OnPropertyChanged("Name");
                OnPropertyChanged("CalGrpName");
                OnPropertyChanged("ID");
                OnPropertyChanged("Id");
                OnPropertyChanged("DisplayOrder");
                OnPropertyChanged("GroupColor");
                OnPropertyChanged("DBRow");
            }
        }
        private Dictionary<string, object> m_DBRow;

        public List<CalendarItem> Children
        {
            get { return m_Children; }
            private set
            {
                if (Equals(m_Children, value))
                {
                    return;
                }

                m_Children = value;
                OnPropertyChanged("Children");
            }
        }
        private List<CalendarItem> m_Children = new List<CalendarItem>();

        public IECalendar(Dictionary<string, object> dbRow)
        {
            DBRow = dbRow;
        }

        /// <summary>
        /// Unlike CalendarItem.Summary this calls ToString directly, so a null title throws.
        /// </summary>
        public string Name { get { return DBRow["title"].ToString(); } }

        public long ID { get { return (long)DBRow["ROWID"]; } }

        public long DisplayOrder { get { return (long)DBRow["display_order"]; } }

        public bool IsAllGroup
        {
            get { return m_IsAllGroup; }
            set
            {
                if (m_IsAllGroup == value)
                {
                    return;
                }

                m_IsAllGroup = value;
                OnPropertyChanged("IsAllGroup");
            }
        }
        private bool m_IsAllGroup = false;

        public string CalGrpName
        {
            get
            {
                // Only this one literal placeholder is rewritten into readable text; every other
                // name passes through unchanged.
                return (Name == "DEFAULT_TASK_CALENDAR_NAME" ? "Default Task Calendar Name" : Name);
            }
        }
        public Color GroupColor
        {
            get
            {
                // Separate red, green and blue columns take priority over a single color column;
                // all three must exist, and each is expected as a boxed long that is narrowed to
                // int.
                if (DBRow.ContainsKey("color_r") && DBRow.ContainsKey("color_g") && DBRow.ContainsKey("color_b"))
                {
                    return System.Drawing.Color.FromArgb((int)(long)DBRow["color_r"], (int)(long)DBRow["color_g"], (int)(long)DBRow["color_b"]);
                }

                if (DBRow.ContainsKey("color"))
                {
                    // The color column is parsed as an HTML color string, such as a hex code or a
                    // known color name; text it cannot parse makes ColorTranslator throw.
                    return ColorTranslator.FromHtml(DBRow["color"].ToString());
                }

                // Black is the fallback when the row has no color columns at all.
                return System.Drawing.Color.Black;
            }
        }

        public string Id
        {
            get
            {
                return ID.ToString();
            }
        }

        public System.Windows.Media.Color? BaseColor => null;

        public bool? IsVisible
        {
            get { return m_IsVisible; }
            set
            {
                // Equals on the nullable avoids notifying when the value is unchanged, treating
                // null equal to null.
                if (Equals(m_IsVisible, value))
                {
                    return;
                }
                m_IsVisible = value;
                OnPropertyChanged("IsVisible");
            }
        }
        /// <summary>
        /// Calendars start visible.
        /// </summary>
        private bool? m_IsVisible = true;

        public string Description => null;

        public string OwningResourceId
        {
            get { return "DefaultUser"; }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public void OnPropertyChanged(string name)
        {
            // The null-conditional call reads the delegate once, so an unsubscribe between the
            // check and the call cannot cause a null invocation.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
