/*
 * Represents one calendar event as a file item named after the event's start date-time text, with
 * ".vcf" as its extension.
 */
using System.IO;
using iExplorer.Database_Parsing.Backups.Calendar;
using iExplorer.Properties;
using iExplorer.Utilities;

namespace iExplorer
{
    class IEFSICalendarEventItem : FileSystemItem
    {
        private readonly CalendarItem _calendarEventItem;

        public IEFSICalendarEventItem(IEFSICalendarRoot calRoot, CalendarItem calEvent) : base(calRoot, FSItemType.CalendarEventItem, true)
        {
            _calendarEventItem = calEvent;
        }

        public override string DisplayName
        {
            get
            {
                // ChangeExtension replaces everything after the last dot, so a dotted date is cut
                // short. Example: "1.2.2020 10:00" becomes "1.2.vcf".
                return Path.ChangeExtension(_calendarEventItem.DateAndTimeStartStr.ToString().RemoveInvalidFilenameChars(), ".vcf");
            }
        }
    }
}
