using System;
using System.Collections.Generic;
using iExplorer.Database_Parsing.Backups.Calendar;
using Ical.Net.Serialization.iCalendar.Serializers;
using Xunit;

namespace iExplorer.Tests
{
    public class CalendarExportTests
    {
        [Fact]
        public void AlarmRowsBecomeOneTriggerEach()
        {
            var relative = new CalendarAlarm(new Dictionary<string, object> { { "trigger_date", null }, { "trigger_interval", -900L } });
            var absolute = new CalendarAlarm(new Dictionary<string, object> { { "trigger_date", 600000000L }, { "trigger_interval", null } });
            var calendar = new Ical.Net.Calendar();
            var ev = new Ical.Net.Event { Summary = "Dentist", DtStart = new Ical.Net.DataTypes.CalDateTime(new DateTime(2020, 1, 2, 9, 0, 0, DateTimeKind.Utc), "UTC") };
            ev.Alarms.Add(relative.ICalNetAlarm);
            ev.Alarms.Add(absolute.ICalNetAlarm);
            calendar.Events.Add(ev);

            var ics = new CalendarSerializer(new Ical.Net.Serialization.SerializationContext()).SerializeToString(calendar);

            Assert.Contains("\r\nTRIGGER:-PT15M\r\n", ics);
            Assert.Contains("\r\nTRIGGER;VALUE=DATE-TIME:20200106T104000Z\r\n", ics);
            Assert.DoesNotContain("PT0S", ics);
        }
    }
}
