using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using iExplorer.Database_Parsing.Backups.Calendar;
using iExplorer.Tasks.UserActionTasks.Calendar;
using Xunit;

namespace iExplorer.Tests
{
    /// <summary>
    /// The calendar reader on Calendar.sqlitedb (at ReadCalendarDB: BeginParsing asks the backup
    /// item, which does not load under Mono), then the ICS export of what it read, behind its
    /// registration check and folder dialog.
    /// </summary>
    public class CalendarIcsExportTests
    {
        internal static IECalendarDatabase Read(string sql)
        {
            var reader = new IECalendarDatabase(null);
            typeof(IECalendarDatabase).GetMethod("ReadCalendarDB", BindingFlags.Instance | BindingFlags.NonPublic)
                .Invoke(reader, new object[] { SafariExportTests.Database("Calendar.sqlitedb", sql) });
            return reader;
        }

        [Fact]
        public void CalendarsExportOneIcsFileEach()
        {
            // Start and end are seconds since 2001-01-01 UTC; no Location, Recurrence or Alarm table.
            var reader = Read(
                "CREATE TABLE Calendar (ROWID INTEGER PRIMARY KEY, title TEXT, display_order INTEGER);" +
                "CREATE TABLE CalendarItem (ROWID INTEGER PRIMARY KEY, summary TEXT, description TEXT, start_date REAL, end_date REAL, all_day INTEGER, calendar_id INTEGER, entity_type INTEGER, has_recurrences INTEGER, url TEXT);" +
                "INSERT INTO Calendar VALUES (1, 'Work v1.2', 0), (2, 'Unused', 1);" +
                "INSERT INTO CalendarItem VALUES (1, 'Dentist', NULL, 600000000, 600003600, 0, 1, 2, 0, NULL), (2, 'File taxes', NULL, 600086400, NULL, 0, 1, 3, 0, NULL)," +
                " (3, 'Holiday', NULL, 600048000, 600134399, 1, 1, 2, 0, NULL);");

            // A calendar without items is dropped.
            var work = Assert.Single(reader.CalendarGroups);
            Assert.Equal(new DateTime(2020, 1, 6, 10, 40, 0), reader.CalendarItems[0].DateStart);

            var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ie-cal-" + Guid.NewGuid().ToString("N"))).FullName;
            var task = (UserActionExportCalendar)Activator.CreateInstance(typeof(UserActionExportCalendar), true);
            typeof(UserActionExportCalendar).GetProperty("Calendars").SetValue(task, new List<IECalendar> { work });
            typeof(UserActionExportCalendar).GetProperty("TargetDirectory").SetValue(task, folder);
            task.Start();
            task.Wait();

            // The extension is appended: a name with a dot keeps its tail.
            var ics = File.ReadAllText(Path.Combine(folder, "Work v1.2.ics"));
            Assert.Contains("X-WR-CALNAME:Work v1.2", ics);
            Assert.Contains("BEGIN:VEVENT", ics);
            Assert.Contains("SUMMARY:Dentist", ics);
            Assert.Contains("DTSTART:20200106T104000Z", ics);
            Assert.Contains("BEGIN:VTODO", ics);
            Assert.Contains("SUMMARY:File taxes", ics);
            // An all-day event ending on its day's last second ends (exclusively) the next day.
            Assert.Contains("DTSTART;VALUE=DATE:20200107\r\nDTEND;VALUE=DATE:20200108", ics);
        }

        [Fact]
        public void WeeklyEventOnTwoDaysExportsBothDays()
        {
            var reader = Read(
                "CREATE TABLE Calendar (ROWID INTEGER PRIMARY KEY, title TEXT, display_order INTEGER);" +
                "CREATE TABLE CalendarItem (ROWID INTEGER PRIMARY KEY, summary TEXT, description TEXT, start_date REAL, end_date REAL, all_day INTEGER, calendar_id INTEGER, entity_type INTEGER, has_recurrences INTEGER, url TEXT);" +
                "CREATE TABLE Recurrence (ROWID INTEGER PRIMARY KEY, owner_id INTEGER, frequency INTEGER, interval INTEGER, end_date REAL, count INTEGER, specifier TEXT, week_start INTEGER);" +
                "INSERT INTO Calendar VALUES (1, 'Gym', 0);" +
                "INSERT INTO CalendarItem VALUES (1, 'Run', NULL, 600000000, 600003600, 0, 1, 2, 1, NULL);" +
                "INSERT INTO Recurrence VALUES (1, 1, 2, 1, NULL, NULL, 'D=+0MO;D=+0WE', 0);");
            var file = Path.Combine(Path.GetTempPath(), "ie-cal-" + Guid.NewGuid().ToString("N") + ".ics");
            var task = (UserActionExportCalendar)Activator.CreateInstance(typeof(UserActionExportCalendar), true);
            typeof(UserActionExportCalendar).GetProperty("CalendarItems").SetValue(task, new List<CalendarItem>(reader.CalendarItems));
            typeof(UserActionExportCalendar).GetProperty("TargetFilePath").SetValue(task, file);
            task.Start();
            task.Wait();

            Assert.Contains("RRULE:FREQ=WEEKLY;BYDAY=MO,WE", File.ReadAllText(file));
        }

        [Fact]
        public void DatabaseWithoutTablesReadsNoCalendars()
        {
            var reader = Read("CREATE TABLE _SqliteDatabaseProperties (key TEXT, value TEXT);");

            Assert.Empty(reader.CalendarItems);
            Assert.Empty(reader.CalendarGroups);
        }
    }
}
