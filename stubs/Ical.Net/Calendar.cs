// Stand-in for the Ical.Net calendar library in the API the program was written against: the
// served Ical.Net (5.x) can't be restored for .NET Framework here (its DateTimeOnly dependency is
// not served). It holds events, to-dos, alarms and repeat rules and writes them as an iCalendar
// (RFC 5545) file; only the members the program calls.
using System;
using System.Collections.Generic;
using Ical.Net.DataTypes;
using Ical.Net.Interfaces.DataTypes;

namespace Ical.Net
{
    public enum FrequencyType { None, Secondly, Minutely, Hourly, Daily, Weekly, Monthly, Yearly }

    public class Calendar
    {
        public string ProductId { get; set; } = "-//github.com/rianjs/ical.net//NONSGML ical.net 2.2//EN";
        public string Version { get; set; } = "2.0";
        public IList<Event> Events { get; } = new List<Event>();
        public IList<Todo> Todos { get; } = new List<Todo>();
        public IList<KeyValuePair<string, string>> Properties { get; } = new List<KeyValuePair<string, string>>();

        public void AddProperty(string name, string value) => Properties.Add(new KeyValuePair<string, string>(name, value));
    }

    /// <summary>
    /// What events and to-dos share.
    /// </summary>
    public abstract class RecurringComponent
    {
        public string Uid { get; set; } = Guid.NewGuid().ToString();
        public string Summary { get; set; }
        public string Description { get; set; }
        public string Location { get; set; }
        public CalDateTime DtStart { get; set; }
        public IList<IRecurrencePattern> RecurrenceRules { get; set; } = new List<IRecurrencePattern>();
        public IList<Alarm> Alarms { get; } = new List<Alarm>();
    }

    public class Event : RecurringComponent
    {
        public CalDateTime DtEnd { get; set; }

        /// <summary>
        /// An all-day event is written with dates only.
        /// </summary>
        public bool IsAllDay { get; set; }
    }

    public class Todo : RecurringComponent
    {
    }

    public class Alarm
    {
        public string Action { get; set; }
        public Trigger Trigger { get; set; }
    }
}

namespace Ical.Net.Interfaces.DataTypes
{
    public interface IWeekDay
    {
        DayOfWeek DayOfWeek { get; set; }
        int Offset { get; set; }
    }

    public interface IRecurrencePattern
    {
        FrequencyType Frequency { get; set; }
        int Interval { get; set; }
        int Count { get; set; }
        DateTime Until { get; set; }
        IList<IWeekDay> ByDay { get; set; }
        IList<int> ByMonth { get; set; }
    }
}

namespace Ical.Net.DataTypes
{
    /// <summary>
    /// A date and time; with the time zone "UTC" it is written in UTC ("…Z"), without one as a
    /// floating local time.
    /// </summary>
    public class CalDateTime
    {
        public CalDateTime(DateTime value) => Value = value;

        public CalDateTime(DateTime value, string tzId)
        {
            Value = value;
            TzId = tzId;
        }

        public DateTime Value { get; }
        public string TzId { get; }
        public bool IsUtc => TzId == "UTC" || Value.Kind == DateTimeKind.Utc;
    }

    public class WeekDay : IWeekDay
    {
        public DayOfWeek DayOfWeek { get; set; }
        public int Offset { get; set; }
    }

    public class RecurrencePattern : IRecurrencePattern
    {
        public FrequencyType Frequency { get; set; }
        public int Interval { get; set; } = 1;
        /// <summary>
        /// 0 or less: no count.
        /// </summary>
        public int Count { get; set; }
        /// <summary>
        /// DateTime.MinValue: no end.
        /// </summary>
        public DateTime Until { get; set; }
        public IList<IWeekDay> ByDay { get; set; } = new List<IWeekDay>();
        public IList<int> ByMonth { get; set; } = new List<int>();
    }

    /// <summary>
    /// When an alarm goes off: at a date and time, or at an offset from the start.
    /// </summary>
    public class Trigger
    {
        private CalDateTime _dateTime;
        private TimeSpan? _duration;

        /// <summary>
        /// A trigger is a date or a duration: setting one clears the other.
        /// </summary>
        public CalDateTime DateTime
        {
            get => _dateTime;
            set { _dateTime = value; if (value != null) _duration = null; }
        }

        public TimeSpan? Duration
        {
            get => _duration;
            set { _duration = value; if (value != null) _dateTime = null; }
        }
    }
}

namespace Ical.Net.Serialization
{
    public class SerializationContext
    {
    }
}
