/*
 * Wraps one alarm row from a calendar database, given as a column-name-to-value dictionary, and
 * builds an Ical.Net Alarm from it. Every property reads the row again on each access.
 * ICalNetAlarm sets an absolute trigger time, a relative offset, or both, depending on which
 * columns hold values.
 */
using System;
using iExplorer.Utilities;
using System.Collections.Generic;
using Ical.Net;
using Ical.Net.DataTypes;
using DateTime = System.DateTime;

namespace iExplorer.Database_Parsing.Backups.Calendar
{
    public class CalendarAlarm
    {
        private Dictionary<string, object> DBRow { get; set; }
        public CalendarAlarm(Dictionary<string, object> dbRow)
        {
            DBRow = dbRow;
        }

        /// <summary>
        /// The cast needs the value to be a boxed long. When the column is absent, the result is
        /// -1.
        /// </summary>
        public long OwnerId => (long) (DBRow.ContainsKey("calendaritem_owner_id") ? DBRow["calendaritem_owner_id"] : -1L);
        public DateTime? TriggerDate => SQLiteHelper.SqlDateOrNullFrom2001(DBRow["trigger_date"]);
        public int? TriggerInterval => SQLiteHelper.SqlInt(DBRow["trigger_interval"]);

        public Alarm ICalNetAlarm
        {
            get
            {
                var alarm = new Alarm { Trigger = new Trigger() };
                if (TriggerDate != null)
                {
                    alarm.Trigger.DateTime = new CalDateTime(TriggerDate.Value);
                }

                if (TriggerInterval != null)
                {
                    // The interval is taken as seconds. For example, -900 becomes a trigger
                    // duration of minus 15 minutes.
                    alarm.Trigger.Duration = TimeSpan.FromSeconds(TriggerInterval.Value);
                }

                return alarm;
            }
        }
    }
}
