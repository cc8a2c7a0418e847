/*
 * Returns the data item bound to a schedule activity. When the activity has none, it falls back to
 * its root activity's data item, and any non-activity value yields null.
 */
using System;
using System.Globalization;
using Infragistics.Controls.Schedules;
using iExplorer.Database_Parsing.Backups.Calendar;
using iExplorer.Utilities;

namespace iExplorer.Main_Window.Special_Views.Backup.Calendar {

	public class CalendarItemConverter: OneWayConverter {
		public override object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
			return (value as ActivityBase)?.DataItem ?? ((value as ActivityBase)?.RootActivity)?.DataItem;
		}
	}
}
