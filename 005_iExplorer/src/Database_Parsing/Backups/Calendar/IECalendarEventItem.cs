/*
 * Holds one calendar event or reminder read from a backup, turns its raw fields into display
 * strings, and writes it out as an iCalendar VEVENT or VTODO block. Start and end dates use
 * DateTime.MinValue to mean unset, and the getters and the export blank or skip a date that still
 * holds it. The raw frequency and interval numbers are decoded in one place, Frequency, which
 * FrequencyToString, IsRepeating and the RRULE in GetICSString all read, so a change to that
 * mapping reaches display and export together. GetICSString builds the text with SanitizeForICS,
 * ICSDateString and one AddAlarmEntry call per alarm.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Calendar
{
	// Individual Calendar Event or Task/Reminder
	class IECalendarEventItem
	{
		// Table Order
		public int _rowID;

		// Mandatory
		public DateTime _dateStart = DateTime.MinValue;
		/// <summary>
		/// MinValue stays as the not-set marker here; DateEnd, DateAndTimeEndStr and the DTEND line
		/// all test for it.
		/// </summary>
		public DateTime _dateEnd = DateTime.MinValue;
		public String _summary;

		// Optional
		public String _location;
		public String _url;
		public String _description;
		public bool _isAllDayEvent;
		public bool _isRepeating;
		public String _calendarGroupID;
		public int _locationID;

		/// <summary>
		/// Written as DTSTAMP on export only when set, using the event's all-day flag, so an
		/// all-day event gets a date-only stamp.
		/// </summary>
		public DateTime _displayDate = DateTime.MinValue;
		public int _rawFrequency;
		/// <summary>
		/// Defaults to 1, so a weekly rule for which no interval is read still decodes as
		/// Every_Week rather than None.
		/// </summary>
		public int _rawInterval = 1;
		public MPUtilities.CalendarEventItemFrequency _frequency;

		/// <summary>
		/// When set, appended to the RRULE as UNTIL; left at MinValue, the exported rule has no
		/// end.
		/// </summary>
		public DateTime _frequencyDateEnd = DateTime.MinValue;
		public List<DateTime> frequencyDates = new List<DateTime>();

		#region Properties
		public int ROWID { get { return _rowID; } set { _rowID = value; } }
		public int RawFrequency { get { return _rawFrequency; } set { _rawFrequency = value; } }
		public int RawInterval { get { return _rawInterval; } set { _rawInterval = value; } }

		/// <summary>
		/// Decoded on every read from RawFrequency, with RawInterval consulted only for the weekly
		/// code 2: interval 1 gives Every_Week, 2 gives Every_2_Weeks, and any other interval, like
		/// any unknown frequency code, falls back to None. Example: RawFrequency 2 with RawInterval
		/// 3 yields None, so the item shows no repeat text and exports no RRULE.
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
					case 2: // weekly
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
		/// None maps to an empty string, so callers showing this get a blank rather than a label.
		/// </summary>
		public String FrequencyToString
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
		/// Converted to local time before formatting; empty while the start still holds the
		/// MinValue marker.
		/// </summary>
		public String DateStart
		{
			get
			{
				if (!_dateStart.Equals(DateTime.MinValue))
					return _dateStart.ToLocalTime().ToShortDateString();
				else
					return "";
			}
		}

		public String DateEnd
		{
			get
			{
				if (!_dateEnd.Equals(DateTime.MinValue))
					return _dateEnd.ToLocalTime().ToShortDateString();
				else
					return "";
			}
		}

		/// <summary>
		/// Unlike DateStart, this doesn't test for the MinValue marker, so only the all-day flag
		/// decides between the fixed label and a formatted time.
		/// </summary>
		public String TimeStart
		{
			get
			{
				if (_isAllDayEvent)
					return "All Day";
				else
					return _dateStart.ToLocalTime().ToShortTimeString();
			}
		}

		public String TimeEnd
		{
			get
			{
				if (_isAllDayEvent)
					return "All Day";
				else
					return _dateEnd.ToLocalTime().ToShortTimeString();
			}
		}

		public String DateAndTimeStartStr
		{
			get
			{
				// For all-day events this shows the start date only, with no time.
				if (_isAllDayEvent)
				{
					DateTime dateAndTimeStart = _dateStart.ToLocalTime();
					return dateAndTimeStart.ToShortDateString();
				}
				else if (!_dateStart.Equals(DateTime.MinValue))
				{
					DateTime dateAndTimeStart = _dateStart.ToLocalTime();
					return dateAndTimeStart.ToShortDateString() + ", " + _dateStart.ToLocalTime().ToShortTimeString();
				}
				else
					return "";
			}
		}

		/// <summary>
		/// Mirrors DateAndTimeStartStr for the end: date only for all-day items, date plus time
		/// otherwise, and empty when the end is unset and the item isn't all-day.
		/// </summary>
		public String DateAndTimeEndStr
		{
			get
			{
				if (_isAllDayEvent)
				{
					DateTime dateAndTimeStart = _dateEnd.ToLocalTime();
					return dateAndTimeStart.ToShortDateString();
				}
				else if (!_dateEnd.Equals(DateTime.MinValue))
				{
					DateTime dateAndTimeEnd = _dateEnd.ToLocalTime();
					return dateAndTimeEnd.ToShortDateString() + ", " + _dateEnd.ToLocalTime().ToShortTimeString();
				}
				else
					return "";
			}
		}

		public String URL { get { return _url; } }

		public String Summary { get { return _summary; } }

		public String Location { get { return _location; } }

		public String Description { get { return _description; } }

		/// <summary>
		/// Built from the Days, Hours and Minutes components of end minus start, each included only
		/// when above zero and singular for 1; seconds are dropped. Example: 09:00 to 10:30 the
		/// next day gives "1 Day 1 Hour 30 Minutes". An end at or before the start yields an empty
		/// string, and a result with no minutes keeps a trailing space, such as "2 Hours ".
		/// </summary>
		public String Duration
		{
			get
			{
				String durationStr = "";

				if (_isAllDayEvent)
					return "All Day";

				TimeSpan duration = _dateEnd.Subtract(_dateStart);
				if (duration.Days > 0)
				{
					if (duration.Days == 1)
					{
						durationStr += "1 Day ";
					}
					else
					{
						durationStr += duration.Days.ToString() + " Days ";
					}
				}

				if (duration.Hours > 0)
				{
					if (duration.Hours == 1)
					{
						durationStr += "1 Hour ";
					}
					else
					{
						durationStr += duration.Hours.ToString() + " Hours ";
					}
				}

				if (duration.Minutes > 0)
				{
					if (duration.Minutes == 1)
					{
						durationStr += "1 Minute";
					}
					else
					{
						durationStr += duration.Minutes.ToString() + " Minutes";
					}
				}

				return durationStr;
			}
		}

		/// <summary>
		/// Gives the frequency label when the repeat flag is set, so a repeating item whose codes
		/// decode to None shows an empty string rather than "No".
		/// </summary>
		public String IsRepeating
		{
			get
			{
				if (_isRepeating)
					return FrequencyToString;
				else
					return "No";
			}
		}

		public int EntityType { get; set; }

		/// <summary>
		/// Filled from outside; GetICSString writes one VALARM per entry, in list order.
		/// </summary>
		private List<IECalendarAlarm> _alarms = new List<IECalendarAlarm>();
		public List<IECalendarAlarm> Alarms { get { return _alarms; } }
		#endregion

		#region ICS export methods
		/// <summary>
		/// Backslash must be escaped first; otherwise the backslashes added for ':' and ',' would
		/// be doubled again. Semicolons are escaped and newlines become a literal "\n".
		/// </summary>
		public static String SanitizeForICS(String str)
		{
			// Example: the text a\b, c becomes a\\b\, c. The input must not be null, since
			// Contains would throw; GetICSString calls this only for non-null fields.
			if (str.Contains("\\"))
				str = str.Replace("\\", "\\\\");

			if (str.Contains(":"))
				str = str.Replace(":", "\\:");

			if (str.Contains(","))
				str = str.Replace(",", "\\,");

			if (str.Contains(";"))
				str = str.Replace(";", "\\;");

			// CRLF pairs are replaced first so each pair becomes a single \n escape rather than
			// two.
			str = str.Replace("\r\n", "\\n").Replace("\n", "\\n").Replace("\r", "\\n");

			return str;
		}

		/// <summary>
		/// All-day values are written with VALUE=DATE and only the date; others use a date-time
		/// pattern in which T and Z are literal characters. No time-zone conversion happens here,
		/// so the fields of dt are written as they are.
		/// </summary>
		public static String ICSDateString(String baseTag, DateTime dt, Boolean isAllDay)
		{
			if (isAllDay)
				return String.Format("{0};VALUE=DATE:{1}", baseTag, dt.ToString("yyyyMMdd"));
			else
				return String.Format("{0}:{1}", baseTag, dt.ToString("yyyyMMddTHHmmssZ"));
		}

		/// <summary>
		/// Properties are emitted in a fixed order: DTSTAMP, DESCRIPTION, LOCATION, SUMMARY, URL,
		/// DTSTART, DTEND, RRULE, then alarms. Text fields appear only when non-null, and dates
		/// only when not MinValue. An EntityType of 3 opens and closes the block as VTODO and every
		/// other value as VEVENT, so the BEGIN and END tests must stay in step.
		/// </summary>
		public String GetICSString()
		{
			StringBuilder item = new StringBuilder();

			if (EntityType == 3)
				item.AppendLine("BEGIN:VTODO");
			else
				item.AppendLine("BEGIN:VEVENT");

			if (_displayDate != DateTime.MinValue)
				item.AppendLine(ICSDateString("DTSTAMP", _displayDate, _isAllDayEvent));

			if (_description != null)
			{
				item.AppendLine((String.Format("DESCRIPTION:{0}", SanitizeForICS(_description))));
			}

			if (_location != null)
			{
				item.AppendLine((String.Format("LOCATION:{0}", SanitizeForICS(_location))));
			}

			if (_summary != null)
			{
				item.AppendLine((String.Format("SUMMARY:{0}", SanitizeForICS(_summary))));
			}

			if (_url != null)
			{
				item.AppendLine((String.Format("URL:{0}", SanitizeForICS(_url))));
			}

			if (_dateStart != DateTime.MinValue)
				item.AppendLine(ICSDateString("DTSTART", _dateStart, _isAllDayEvent));

			if (_dateEnd != DateTime.MinValue)
				item.AppendLine(ICSDateString("DTEND", _dateEnd, _isAllDayEvent));

			String RRULE = null;
			// None and any unmatched value leave RRULE null, so no recurrence line is written.
			// Example: Every_2_Weeks with an end date set gives
			// RRULE:FREQ=WEEKLY;INTERVAL=2;UNTIL= followed by that date.
			switch (Frequency)
			{
				case MPUtilities.CalendarEventItemFrequency.Every_Day:
					RRULE = "RRULE:FREQ=DAILY";
					break;
				case MPUtilities.CalendarEventItemFrequency.Every_Week:
					RRULE = "RRULE:FREQ=WEEKLY";
					break;
				case MPUtilities.CalendarEventItemFrequency.Every_2_Weeks:
					RRULE = "RRULE:FREQ=WEEKLY;INTERVAL=2";
					break;
				case MPUtilities.CalendarEventItemFrequency.Every_Month:
					RRULE = "RRULE:FREQ=MONTHLY";
					break;
				case MPUtilities.CalendarEventItemFrequency.Every_Year:
					RRULE = "RRULE:FREQ=YEARLY";
					break;
			}

			if (RRULE != null)
			{
				if (_frequencyDateEnd != DateTime.MinValue)
				{
					RRULE += ";UNTIL=" + _frequencyDateEnd.ToString("yyyyMMddTHHmmssZ");
				}

				item.AppendLine(RRULE);
			}

			foreach (IECalendarAlarm alarm in Alarms)
			{
				AddAlarmEntry(alarm, item);
			}

			if (EntityType == 3)
				item.AppendLine("END:VTODO");
			else
				item.AppendLine("END:VEVENT");

			return item.ToString();
		}

		/// <summary>
		/// TriggerDate wins when both are set; otherwise the interval in seconds becomes a signed
		/// duration, so -900 gives TRIGGER:-PT900S. With neither set, the alarm is written without
		/// a TRIGGER line. The action is always DISPLAY with a fixed description.
		/// </summary>
		private void AddAlarmEntry(IECalendarAlarm alarm, StringBuilder sb)
		{
			sb.AppendLine("BEGIN:VALARM");
			if (alarm.TriggerDate != null)
			{
				sb.AppendLine("TRIGGER;VALUE=DATE-TIME:" + alarm.TriggerDate.Value.ToString("yyyyMMddTHHmmssZ"));
			}
			else if (alarm.TriggerInterval != null)
			{
				int interval = alarm.TriggerInterval.Value;
				sb.AppendLine(String.Format("TRIGGER:{0}PT{1}S", interval < 0 ? "-" : "", Math.Abs(interval)));
			}

			sb.AppendLine("DESCRIPTION:Event reminder");
			sb.AppendLine("ACTION:DISPLAY");

			sb.AppendLine("END:VALARM");
		}

		#endregion
	}
}
