// Part of the Ical.Net stand-in (see Calendar.cs): writes a Calendar as iCalendar text (RFC 5545),
// lines ended by CRLF and folded at 75 octets.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Ical.Net.DataTypes;
using Ical.Net.Interfaces.DataTypes;

namespace Ical.Net.Serialization.iCalendar.Serializers
{
    /// <summary>
    /// SerializeToString builds a list of lines and joins them, each folded and ended by CRLF. It
    /// writes the calendar's header and properties, then every event, then every to-do, all stamped
    /// with one DTSTAMP per call. Common adds the parts both kinds share: location, rules whose
    /// frequency is not None, summary, description, uid and alarms. Text values pass through
    /// Escape, and a Local DateTime is turned to UTC before it is written. Serialize encodes that
    /// same string with the caller's encoding, writes it to the stream and flushes it.
    /// </summary>
    public class CalendarSerializer
    {
        /// <summary>
        /// The context is ignored in this stub, unlike Ical.Net, whose serializer keeps the context
        /// it is given.
        /// </summary>
        public CalendarSerializer(SerializationContext context) { }

        public void Serialize(Calendar calendar, Stream stream, Encoding encoding)
        {
            var bytes = encoding.GetBytes(SerializeToString(calendar));
            stream.Write(bytes, 0, bytes.Length);
            stream.Flush();
        }

        public string SerializeToString(Calendar calendar)
        {
            var lines = new List<string> { "BEGIN:VCALENDAR", "PRODID:" + calendar.ProductId, "VERSION:" + calendar.Version };
            lines.AddRange(calendar.Properties.Select(p => p.Key + ":" + Escape(p.Value)));
            var stamp = Utc(DateTime.UtcNow);
            foreach (var e in calendar.Events)
            {
                lines.Add("BEGIN:VEVENT");
                lines.Add("DTSTAMP:" + stamp);
                if (e.DtStart != null) lines.Add("DTSTART" + DateValue(e.DtStart, e.IsAllDay));
                // An all-day event that ends on its start's date ends the next day (the end date is
                // exclusive), as the library moves it when the event is made all-day.
                var end = e.IsAllDay && e.DtStart != null && e.DtEnd?.Value.Date == e.DtStart.Value.Date ? new CalDateTime(e.DtEnd.Value.AddDays(1), e.DtEnd.TzId) : e.DtEnd;
                if (end != null) lines.Add("DTEND" + DateValue(end, e.IsAllDay));
                Common(e, lines);
                lines.Add("END:VEVENT");
            }
            foreach (var t in calendar.Todos)
            {
                lines.Add("BEGIN:VTODO");
                lines.Add("DTSTAMP:" + stamp);
                if (t.DtStart != null) lines.Add("DTSTART" + DateValue(t.DtStart, false));
                Common(t, lines);
                lines.Add("END:VTODO");
            }
            lines.Add("END:VCALENDAR");
            return string.Concat(lines.Select(l => Fold(l) + "\r\n"));
        }

        static void Common(RecurringComponent c, List<string> lines)
        {
            if (c.Location != null) lines.Add("LOCATION:" + Escape(c.Location));
            foreach (var rule in c.RecurrenceRules.Where(r => r.Frequency != FrequencyType.None))
                lines.Add("RRULE:" + Rule(rule));
            if (c.Summary != null) lines.Add("SUMMARY:" + Escape(c.Summary));
            if (c.Description != null) lines.Add("DESCRIPTION:" + Escape(c.Description));
            lines.Add("UID:" + c.Uid);
            foreach (var alarm in c.Alarms)
            {
                lines.Add("BEGIN:VALARM");
                if (alarm.Action != null) lines.Add("ACTION:" + alarm.Action);
                if (alarm.Trigger?.DateTime != null) lines.Add("TRIGGER;VALUE=DATE-TIME:" + Utc(alarm.Trigger.DateTime.Value));
                if (alarm.Trigger?.Duration != null) lines.Add("TRIGGER:" + Duration(alarm.Trigger.Duration.Value));
                lines.Add("END:VALARM");
            }
        }

        static string Rule(IRecurrencePattern r)
        {
            var parts = new List<string> { "FREQ=" + r.Frequency.ToString().ToUpperInvariant() };
            if (r.Until != DateTime.MinValue) parts.Add("UNTIL=" + Utc(r.Until));
            if (r.Count > 0) parts.Add("COUNT=" + r.Count);
            if (r.Interval > 1) parts.Add("INTERVAL=" + r.Interval);
            if (r.ByDay?.Count > 0)
                parts.Add("BYDAY=" + string.Join(",", r.ByDay.Select(d => (d.Offset != 0 ? d.Offset.ToString() : "") + d.DayOfWeek.ToString().Substring(0, 2).ToUpperInvariant())));
            if (r.ByMonth?.Count > 0) parts.Add("BYMONTH=" + string.Join(",", r.ByMonth));
            return string.Join(";", parts);
        }

        static string DateValue(CalDateTime d, bool dateOnly)
        {
            if (dateOnly) return ";VALUE=DATE:" + d.Value.ToString("yyyyMMdd");
            return ":" + (d.IsUtc ? Utc(d.Value) : d.Value.ToString("yyyyMMdd'T'HHmmss"));
        }

        static string Utc(DateTime d)
            => (d.Kind == DateTimeKind.Local ? d.ToUniversalTime() : d).ToString("yyyyMMdd'T'HHmmss'Z'");

        /// <summary>
        /// An RFC 5545 duration: -PT15M, P1D, PT1H30M, …
        /// </summary>
        static string Duration(TimeSpan span)
        {
            var sb = new StringBuilder(span < TimeSpan.Zero ? "-P" : "P");
            span = span.Duration();
            if (span.Days > 0) sb.Append(span.Days + "D");
            if (span.Hours > 0 || span.Minutes > 0 || span.Seconds > 0 || span == TimeSpan.Zero)
            {
                sb.Append('T');
                if (span.Hours > 0) sb.Append(span.Hours + "H");
                if (span.Minutes > 0) sb.Append(span.Minutes + "M");
                if (span.Seconds > 0 || span == TimeSpan.Zero) sb.Append(span.Seconds + "S");
            }
            return sb.ToString();
        }

        static string Escape(string text)
            => text.Replace("\\", "\\\\").Replace(";", "\\;").Replace(",", "\\,").Replace("\r\n", "\\n").Replace("\n", "\\n");

        /// <summary>
        /// Lines longer than 75 octets continue on lines that start with a space.
        /// </summary>
        static string Fold(string line)
        {
            var sb = new StringBuilder();
            var octets = 0;
            foreach (var ch in line)
            {
                var size = Encoding.UTF8.GetByteCount(ch.ToString());
                if (octets + size > 75)
                {
                    sb.Append("\r\n ");
                    octets = 1;
                }
                sb.Append(ch);
                octets += size;
            }
            return sb.ToString();
        }
    }
}
