/*
 * Design-time calendar event with fixed sample values, which derives display strings, local start
 * and end times, and ICS text from a few base properties. DateStart and DateEnd read the clock on
 * every access, and IsAllDay is true. Start and End turn the nullable dates into plain DateTimes,
 * AdjustedStart and AdjustedEnd apply local-time conversion, and the info-text properties format
 * those values. The setters for the recurrence and location objects also raise change notices for
 * the properties derived from them.
 */
using Humanizer;
using iExplorer.Database_Parsing.Backups.Calendar;
using Infragistics;
using Infragistics.Controls.Schedules;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace iExplorer.DesignInstances
{
	// for demo purposes only
	public class CalendarItemDesignInstance : INotifyPropertyChanged
	{
		public bool IsAllDay => true;
		/// <summary>
		/// Evaluated on each read, so two reads give slightly different times.
		/// </summary>
		public DateTime? DateStart => DateTime.Now;
		public DateTime? DateEnd => DateTime.Now.AddDays(1);

		/// <summary>
		/// All-day events show only the date. Timed events show "date, time", and a missing or
		/// MinValue start gives "".
		/// </summary>
		public string DateAndTimeStartStr
		{
			get
			{
				if (IsAllDay)
				{
					return DateStart?.ToShortDateString() ?? "";
				}
				if (DateStart != null && DateStart != DateTime.MinValue)
				{
					return DateStart?.ToShortDateString() + ", " + DateStart?.ToShortTimeString();
				}
				return "";
			}
		}

		public string DateAndTimeEndStr
		{
			get
			{
				if (IsAllDay)
				{
					return DateEnd?.ToShortDateString() ?? "";
				}
				if (DateEnd != null && DateEnd != DateTime.MinValue)
				{
					return DateEnd?.ToShortDateString() + ", " + DateEnd?.ToShortTimeString();
				}
				return "";
			}
		}

		public string URL => "www.example-url.com";
		public string Summary => "example summary text";
		public string Description => "example description text";
		/// <summary>
		/// For timed events, the end-minus-start span is humanized between milliseconds and weeks,
		/// so a one-day gap reads as "1 day". A missing date gives "", and all-day events give "All
		/// Day".
		/// </summary>
		public string DurationString
		{
			get
			{
				if (!IsAllDay)
				{
					if (DateStart != null)
					{
						if (DateEnd != null)
						{
							return (DateEnd.Value - DateStart.Value).Humanize(maxUnit: Humanizer.Localisation.TimeUnit.Week, minUnit: Humanizer.Localisation.TimeUnit.Millisecond);
						}
					}
					return "";
				}
				else
				{
					return "All Day";
				}
			}
		}
		public bool? IsRepeating => false;
		public string IsRepeatingString => IsRepeating == true ? "Yes" : "No";
		CalendarRecurrence _recurrenceObj = null;
		public CalendarRecurrence RecurrenceObj
		{
			get
			{
				return _recurrenceObj;
			}
			set
			{
				// The notices are raised only when the value really changes.
				if (object.Equals(_recurrenceObj, value))
					return;
				_recurrenceObj = value;
				// RecurrenceInfoText and Recurrence both read RecurrenceObj, so bindings to them
				// must refresh as well.
				this.OnPropertyChanged("RecurrenceInfoText");
				this.OnPropertyChanged("Recurrence");
				this.OnPropertyChanged("RecurrenceObj");
			}
		}
		CalendarLocation _locationObj = null;

		public CalendarLocation LocationObj
		{
			get
			{
				return _locationObj;
			}
			set
			{
				if (object.Equals(_locationObj, value))
					return;
				_locationObj = value;

				// Location reads LocationObj.Title, so it is notified along with the object.
				this.OnPropertyChanged("Location");
				this.OnPropertyChanged("LocationObj");
			}
		}

		List<CalendarAlarm> _alarms = new List<CalendarAlarm>();
		public List<CalendarAlarm> Alarms
		{
			get
			{
				return _alarms;
			}
			private set
			{
				if (object.Equals(_alarms, value))
					return;
				_alarms = value;
				this.OnPropertyChanged("Alarms");
			}
		}

		List<DateTime> _frequencyDates = new List<DateTime>();
		public List<DateTime> FrequencyDates
		{
			get
			{
				return _frequencyDates;
			}
			private set
			{
				if (object.Equals(_frequencyDates, value))
					return;
				_frequencyDates = value;
				this.OnPropertyChanged("FrequencyDates");
			}
		}

		/// <summary>
		/// Backslashes are escaped first, so the backslashes added for ':' and ',' are not doubled;
		/// "a:b,c" becomes "a\:b\,c".
		/// </summary>
		public static string SanitizeForICS(string str)
		{
			return (str
					.Replace("\\", "\\\\")
					.Replace(":", "\\:")
					.Replace(",", "\\,"));
		}

		/// <summary>
		/// Timed values become "TAG:yyyyMMddTHHmmssZ", with T and Z written as literal characters
		/// and dt formatted as passed, without conversion. All-day values become
		/// "TAG;VALUE=DATE:yyyyMMdd".
		/// </summary>
		public static string ICSDateString(string baseTag, DateTime dt, bool isAllDay)
		{
			if (!isAllDay)
			{
				return baseTag + ":" + dt.ToString("yyyyMMddTHHmmssZ");
			}
			else
			{
				return baseTag + ";VALUE=DATE:" + dt.ToString("yyyyMMdd");
			}
		}

		/// <summary>
		/// A timed event whose local start and end fall on different dates gives "from " plus the
		/// full start DateTime. Every other case gives the start's long date.
		/// </summary>
		public string StartInfoText
		{
			get
			{
				if (!IsAllDay)
				{
					if (AdjustedStart.Date != AdjustedEnd.Date)
					{
						return $"from {AdjustedStart}";
					}
				}
				return AdjustedStart.ToLongDateString();
			}
		}
		/// <summary>
		/// Timed events give "to " plus the full end when the dates differ, or "start to end" times
		/// on the same day. All-day events give "All Day".
		/// </summary>
		public string EndInfoText
		{
			get
			{
				if (!IsAllDay)
				{
					if (AdjustedStart.Date != AdjustedEnd.Date)
					{
						return $"to {AdjustedEnd}";
					}
					else
					{
						return AdjustedStart.ToShortTimeString() + " to " + AdjustedEnd.ToShortTimeString();
					}
				}
				else
				{
					return "All Day";
				}
			}
		}
		public string CalendarInfoText => "[Calendar Info Text]";
		/// <summary>
		/// All-day values are date-only and are left as they are. Timed values are converted with
		/// ToLocalTime.
		/// </summary>
		public DateTime AdjustedStart
		{
			get
			{
				return IsAllDay ? Start : Start.ToLocalTime();
			}
		}
		public DateTime AdjustedEnd
		{
			get
			{
				return IsAllDay ? End : End.ToLocalTime();
			}
		}
		public DateRange StartEndRange => new DateRange(AdjustedStart, AdjustedEnd);
		/// <summary>
		/// Null when there is no recurrence or its frequency text is empty. Otherwise the result is
		/// "repeats " plus that text in lower case.
		/// </summary>
		public string RecurrenceInfoText => !string.IsNullOrEmpty(RecurrenceObj?.FrequencyToString) ? $"repeats {RecurrenceObj.FrequencyToString.ToLower()}" : null;
		public string Categories => null;
		/// <summary>
		/// An all-day event ends exactly one day after Start. A timed event uses DateEnd, or
		/// MinValue when it is missing.
		/// </summary>
		public DateTime End => IsAllDay ? Start.AddDays(1) : (DateEnd ?? DateTime.MinValue);
		public string EndTimeZone => null;
		public string Id => 123.ToString();
		public bool IsLocation => false;
		public bool? IsLocked => true;
		public bool IsMeetingRequest => false;
		public bool IsNewVariance => false;
		public bool IsOccurrenceDeleted => false;
		/// <summary>
		/// Follows IsAllDay, so all-day events are not shifted by time zone.
		/// </summary>
		public bool IsTimeZoneNeutral => IsAllDay;
		public bool? IsVisible => null;
		public string Location => LocationObj?.Title;
		public DateTime? MaxOccurrenceDateTime => null;
		public DateTime OriginalOccurrenceEnd => DateTime.MinValue;
		public DateTime OriginalOccurrenceStart => DateTime.MinValue;
		public RecurrenceBase Recurrence => RecurrenceObj?.DateRecurrenceObj;
		public int RecurrenceVersion => 0;
		public string Reminder => null;
		public bool ReminderEnabled => false;
		public TimeSpan ReminderInterval => TimeSpan.Zero;
		public string RootActivityId => null;
		/// <summary>
		/// A missing DateStart falls back to MinValue, and End and the adjusted times build on that
		/// value.
		/// </summary>
		public DateTime Start => DateStart ?? DateTime.MinValue;
		public string StartTimeZone => null;
		public string Subject => Summary;
		public string To => null;
		public string UnmappedProperties => null;
		public long VariantProperties => 0L;

		public static CalendarItemDesignInstance SharedInstance
		{
			get;
		} = new CalendarItemDesignInstance();

		public event PropertyChangedEventHandler PropertyChanged;
		public virtual void OnPropertyChanged(string propertyName)
		{
			PropertyChangedEventHandler handler = this.PropertyChanged;
			if (handler != null)
				handler(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
