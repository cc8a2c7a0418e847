using System;
using System.Collections.Generic;
using System.IO;
using iExplorer.Database_Parsing.Backups.Calendar;
using iExplorer.Tasks.UserActionTasks.Calendar;
using Xunit;

namespace iExplorer.Tests
{
    // entity_type is optional (the older reader read it inside a try): an Event table without it
    // still exports, its items counting as appointments.
    public class CalendarOptionalColumnTests
    {
        [Fact]
        public void EventTableWithoutEntityTypeExportsItsEvents()
        {
            var file = Path.Combine(Path.GetTempPath(), "ie-cal-" + Guid.NewGuid().ToString("N") + ".ics");
            var task = (UserActionExportCalendar)Activator.CreateInstance(typeof(UserActionExportCalendar), true);
            var reader = CalendarIcsExportTests.Read(
                "CREATE TABLE Calendar (ROWID INTEGER PRIMARY KEY, title TEXT, display_order INTEGER);" +
                "CREATE TABLE Event (ROWID INTEGER PRIMARY KEY, summary TEXT, description TEXT, start_date REAL, end_date REAL, all_day INTEGER, calendar_id INTEGER, has_recurrences INTEGER, url TEXT);" +
                "INSERT INTO Calendar VALUES (1, 'Home', 0);" +
                "INSERT INTO Event VALUES (1, 'Dentist', NULL, 600000000, 600003600, 0, 1, 0, NULL);");

            typeof(UserActionExportCalendar).GetProperty("CalendarItems").SetValue(task, new List<CalendarItem>(reader.CalendarItems));
            typeof(UserActionExportCalendar).GetProperty("TargetFilePath").SetValue(task, file);
            task.Start();
            try { task.Wait(); } catch (AggregateException) { }

            Assert.Contains("SUMMARY:Dentist", File.Exists(file) ? File.ReadAllText(file) : "");
        }
    }
}
