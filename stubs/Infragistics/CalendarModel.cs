// Stand-in for Infragistics' schedule model types (DateRange, activity types, date recurrences), a
// commercial library that can't be had here. These types name no WPF type, so they load under Mono.
using System;
using System.Collections.Generic;

namespace Infragistics
{
    /// <summary>A span of time from Start to End.</summary>
    public struct DateRange
    {
        public DateRange(DateTime start, DateTime end)
        {
            Start = start;
            End = end;
        }

        public DateTime Start { get; set; }
        public DateTime End { get; set; }

        /// <summary>True when the two ranges share time; a zero-length range counts at its start.</summary>
        public bool IntersectsWith(DateRange other)
        {
            if (Start == End) return Start >= other.Start && Start < other.End;
            if (other.Start == other.End) return other.Start >= Start && other.Start < End;
            return Start < other.End && other.Start < End;
        }

        public override string ToString() => $"{Start} - {End}";
    }
}

namespace Infragistics.Controls.Schedules
{
    public enum ActivityType
    {
        Appointment,
        Task
    }

    [Flags]
    public enum ActivityTypes
    {
        None = 0,
        Appointment = 1,
        Task = 2,
        All = Appointment | Task
    }

    public enum DateRecurrenceFrequency
    {
        Yearly,
        Monthly,
        Weekly,
        Daily
    }

    public abstract class RecurrenceBase
    {
        /// <summary>The starts of the occurrences of a series that begins at start, in order, up to before.</summary>
        public abstract IEnumerable<DateTime> OccurrenceStarts(DateTime start, DateTime before);
    }

    public abstract class DateRecurrenceRuleBase
    {
    }

    public class DayOfWeekRecurrenceRule : DateRecurrenceRuleBase
    {
        public DayOfWeek Day { get; set; }
        public int RelativePosition { get; set; }
    }

    public class MonthOfYearRecurrenceRule : DateRecurrenceRuleBase
    {
        public int Month { get; set; }
    }

    /// <summary>
    /// A repeat every Interval days, weeks, months or years, ending after Count occurrences or at
    /// Until (0 and null meaning no end). The rules are kept; the stepping does not narrow by them.
    /// </summary>
    public class DateRecurrence : RecurrenceBase
    {
        public int Count { get; set; }
        public DateRecurrenceFrequency Frequency { get; set; }
        public int Interval { get; set; }
        public DateTime? Until { get; set; }
        public List<DateRecurrenceRuleBase> Rules { get; } = new List<DateRecurrenceRuleBase>();

        public override IEnumerable<DateTime> OccurrenceStarts(DateTime start, DateTime before)
        {
            int step = Interval > 0 ? Interval : 1;
            DateTime current = start;
            for (int n = 0; current < before; n++)
            {
                if (Count > 0 && n >= Count) yield break;
                if (Until.HasValue && current > Until.Value) yield break;
                yield return current;
                current = Next(start, (n + 1) * step);
            }
        }

        private DateTime Next(DateTime start, int units)
        {
            switch (Frequency)
            {
                case DateRecurrenceFrequency.Daily: return start.AddDays(units);
                case DateRecurrenceFrequency.Weekly: return start.AddDays(7 * units);
                case DateRecurrenceFrequency.Monthly: return start.AddMonths(units);
                default: return start.AddYears(units);
            }
        }
    }
}
