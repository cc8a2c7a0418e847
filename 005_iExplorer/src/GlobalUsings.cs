// The navigation icons live in iExplorer.Controls; most files name them without importing it.
global using iExplorer.Controls;
// The older generation's name for the same enum.
global using IENavbarIconType = iExplorer.Controls.NavbarIconType;
// The older calendar item's alarm is the newer reader's CalendarAlarm (same columns, same triggers).
global using IECalendarAlarm = iExplorer.Database_Parsing.Backups.Calendar.CalendarAlarm;
