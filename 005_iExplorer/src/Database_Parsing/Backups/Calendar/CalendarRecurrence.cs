/*
 * Wraps one recurrence row from a calendar database and converts it into three shapes: an
 * application frequency enum with its label, an Ical.Net RecurrencePattern, and an Infragistics
 * DateRecurrence. Raw frequency codes 1 to 4 mean daily, weekly, monthly and yearly. The specifier
 * string is parsed by RecurrenceRules into day-of-week and month rules, and both export paths
 * reuse that list. Nothing is cached, so each property re-reads the row and re-parses the
 * specifier on every access.
 */
using iExplorer.Utilities;
using Ical.Net;
using Ical.Net.DataTypes;
using System;
using Infragistics.Controls.Schedules;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

//For more infos on the RECUR field, see
//https://icalendar.org/iCalendar-RFC-5545/3-3-10-recurrence-rule.html
namespace iExplorer.Database_Parsing.Backups.Calendar
{
    public class CalendarRecurrence
    {
        private Dictionary<string, object> DBRow { get; set; }
        private IEBackupFSI BackupFSI { get; set; }

        public CalendarRecurrence(IEBackupFSI backupFSI, Dictionary<string, object> dbRow)
        {
            BackupFSI = backupFSI;
            DBRow = dbRow;
        }

        /// <summary>
        /// owner_id is preferred and event_id is the fallback. If neither key exists, the indexer
        /// throws. The value must be a boxed long.
        /// </summary>
        public long OwnerId => (long)(DBRow.ContainsKey("owner_id") ? DBRow["owner_id"] : DBRow["event_id"]);
        /// <summary>
        /// Null frequency, interval, count and week start all become 0.
        /// </summary>
        public int RawFrequency => SQLiteHelper.SqlInt(DBRow["frequency"]) ?? 0;
        public int RawInterval => (SQLiteHelper.SqlInt(DBRow["interval"]) ?? 0);
        public DateTime? DateEnd => SQLiteHelper.SqlDateOrNullFrom2001(DBRow["end_date"]);
        public int Count => SQLiteHelper.SqlInt(DBRow["count"]) ?? 0;
        public string Specifier => DBRow["specifier"] as string;
        public int WeekStart => SQLiteHelper.SqlInt(DBRow["week_start"]) ?? 0;

        /// <summary>
        /// Only weekly recurrence looks at the interval. Frequency 2 with interval 1 gives
        /// Every_Week, with interval 2 gives Every_2_Weeks, and with interval 3 or 0 gives None.
        /// </summary>
        public MPUtilities.CalendarEventItemFrequency Frequency
        {
            get
            {
                switch (RawFrequency)
                {
                    case 0:
                        return MPUtilities.CalendarEventItemFrequency.None;
                    case 1:
                        return MPUtilities.CalendarEventItemFrequency.Every_Day;
                    case 2:
                        switch (RawInterval)
                        {
                            case 1:
                                return MPUtilities.CalendarEventItemFrequency.Every_Week;
                            case 2:
                                return MPUtilities.CalendarEventItemFrequency.Every_2_Weeks;
                            default:
                                return MPUtilities.CalendarEventItemFrequency.None;
                        }
                    case 3:
                        return MPUtilities.CalendarEventItemFrequency.Every_Month;
                    case 4:
                        return MPUtilities.CalendarEventItemFrequency.Every_Year;
                    default:
                        return MPUtilities.CalendarEventItemFrequency.None;
                }
            }
        }

        /// <summary>
        /// This label follows Frequency, so a weekly rule with interval 3 gets an empty string.
        /// </summary>
        public string FrequencyToString
        {
            get
            {
                switch (Frequency)
                {
                    case MPUtilities.CalendarEventItemFrequency.None:
                        return "";
                    case MPUtilities.CalendarEventItemFrequency.Every_Day:
                        return "Daily";
                    case MPUtilities.CalendarEventItemFrequency.Every_Week:
                        return "Weekly";
                    case MPUtilities.CalendarEventItemFrequency.Every_2_Weeks:
                        return "Bi-Weekly";
                    case MPUtilities.CalendarEventItemFrequency.Every_Month:
                         return "Monthly";
                    case MPUtilities.CalendarEventItemFrequency.Every_Year:
                        return "Yearly";
                    default:
                        return "";
                }
            }
        }

        /// <summary>
        /// Only the raw code is used here. The interval is carried separately in the pattern, so
        /// weekly with interval 3 stays Weekly with Interval 3.
        /// </summary>
        private FrequencyType ICalNetFrequency
        {
            get
            {
                switch (RawFrequency)
                {
                    case 1:
                        return FrequencyType.Daily;
                    case 2:
                        return FrequencyType.Weekly;
                    case 3:
                        return FrequencyType.Monthly;
                    case 4:
                        return FrequencyType.Yearly;
                    default:
                        return FrequencyType.None;
                }
            }
        }

        /// <summary>
        /// Builds a single pattern. Count and Interval are passed through as-is, so a row with no
        /// count gives Count 0.
        /// </summary>
        public List<RecurrencePattern> ICalNetRecurrenceRules
        {
            get
            {
                RecurrencePattern rule = new RecurrencePattern()
                {
                    Count = Count,
                    Frequency = ICalNetFrequency,
                    Interval = RawInterval,
                };

                // Until is set only when the row has an end date.
                if (DateEnd != null)
                {
                    rule.Until = DateEnd.Value;
                }

                // Each day rule appends to ByDay, and the list is created on the first one. For
                // example, the specifier "D=+1MO;D=-1FR" gives Monday with offset 1 and Friday
                // with offset -1.
                RecurrenceRules.Where(r => r is DayOfWeekRecurrenceRule).Cast<DayOfWeekRecurrenceRule>().ForEach(dayRule =>
                {
                    if (rule.ByDay == null) rule.ByDay = new List<Ical.Net.Interfaces.DataTypes.IWeekDay>();
                    rule.ByDay.Add(new WeekDay()
                    {
                        DayOfWeek = dayRule.Day,
                        Offset = dayRule.RelativePosition
                    });
                });

                // Each month rule replaces ByMonth instead of adding to it. So "O=3;O=6" ends with
                // ByMonth set to [6].
                RecurrenceRules.Where(r => r is MonthOfYearRecurrenceRule).Cast<MonthOfYearRecurrenceRule>().ForEach(monthRule =>
                {
                    rule.ByMonth = new List<int>() { monthRule.Month };
                });

                return new List<RecurrencePattern> { rule };
            }
        }

        /// <summary>
        /// Unlike ICalNetFrequency, unknown codes, including 0, map to Yearly here.
        /// </summary>
        public DateRecurrenceFrequency InfragisticsFrequency
        {
            get
            {
                switch (RawFrequency)
                {
                    case 1:
                        return DateRecurrenceFrequency.Daily;
                    case 2:
                        return DateRecurrenceFrequency.Weekly;
                    case 3:
                        return DateRecurrenceFrequency.Monthly;
                    case 4:
                        return DateRecurrenceFrequency.Yearly;
                    default:
                        return DateRecurrenceFrequency.Yearly;
                }
            }
        }

        /// <summary>
        /// Splits the specifier on ';' and tries each part as a day rule first, then as a month
        /// rule. Parts that match neither are dropped. A null or empty specifier gives an empty
        /// list.
        /// </summary>
        public List<DateRecurrenceRuleBase> RecurrenceRules
        {
            get
            {
                var list = new List<DateRecurrenceRuleBase>();
                if (string.IsNullOrEmpty(Specifier)) return list;
                var split = Specifier.Split(';');
                foreach (string rule in split)
                {
                    var dayRule = ReadDayOfWeekRule(rule);
                    if (dayRule != null) { 
                        list.Add(dayRule);
                    }
                    else
                    {
                        var monthRule = ReadMonthOfYearRule(rule);
                        if (monthRule != null) {
                            list.Add(monthRule);
                        }
                    }
                }

                return list;
            }
        }

        /// <summary>
        /// Here Until receives the nullable end date directly, so a row without an end date leaves
        /// it null.
        /// </summary>
        public DateRecurrence DateRecurrenceObj
        {
            get
            {
                var recurrence = new DateRecurrence
                {
                    Count = Count,
                    Frequency = InfragisticsFrequency,
                    Interval = RawInterval,
                    Until = DateEnd
                };
                recurrence.Rules.AddRange(RecurrenceRules);
                return recurrence;
            }
        }
     
        /// <summary>
        /// The whole part must match, and the sign is required. "D=+2TU" parses, but "D=2TU" and
        /// "D=+2Tu" return null.
        /// </summary>
        private DayOfWeekRecurrenceRule ReadDayOfWeekRule(string ruleString)
        {
            Regex dayOfWeekRule = new Regex(@"^D=([+-]\d+)(MO|TU|WE|TH|FR|SA|SU)$");
            Match match = dayOfWeekRule.Match(ruleString);
            if (!match.Success) return null;

            return new DayOfWeekRecurrenceRule
            {
                RelativePosition = int.Parse(match.Groups[1].Value),
                Day = ReadDayOfWeek(match.Groups[2].Value)
            };
        }

        /// <summary>
        /// Because the regex only admits the seven two-letter codes, the throw is reached only if
        /// this is called with some other string.
        /// </summary>
        private DayOfWeek ReadDayOfWeek(string day)
        {
            if (day == "MO") return DayOfWeek.Monday;
            if (day == "TU") return DayOfWeek.Tuesday;
            if (day == "WE") return DayOfWeek.Wednesday;
            if (day == "TH") return DayOfWeek.Thursday;
            if (day == "FR") return DayOfWeek.Friday;
            if (day == "SA") return DayOfWeek.Saturday;
            if (day == "SU") return DayOfWeek.Sunday;

            throw new ArgumentOutOfRangeException();
        }

        /// <summary>
        /// The month number is not range-checked, so "O=13" gives Month 13. A digit string too long
        /// for int makes int.Parse throw.
        /// </summary>
        private MonthOfYearRecurrenceRule ReadMonthOfYearRule(string ruleString)
        {
            Regex monthOfYearRule = new Regex(@"^O=(\d+)$");
            Match match = monthOfYearRule.Match(ruleString);
            if (!match.Success) return null;

            return new MonthOfYearRecurrenceRule
            {
                Month = int.Parse(match.Groups[1].Value)
            };
        }
    }
}
