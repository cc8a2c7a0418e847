/*
 * Supplies the schedule control's activity dialog for every activity type. It always returns a
 * CalendarItemDialog, built from the activity's own data item or from its root activity's.
 */
using System.Windows;
using Infragistics.Controls.Schedules;
using iExplorer.Database_Parsing.Backups.Calendar;

namespace iExplorer.Main_Window.Special_Views.Backup.Calendar {

	public class CustomCalendarEventDialogFactory: ScheduleDialogFactoryBase {
		public override ActivityTypes SupportedActivityDialogTypes => ActivityTypes.All;

		public override FrameworkElement CreateActivityDialog(FrameworkElement container, XamScheduleDataManager dataManager,
			ActivityBase activity, bool allowModifications, bool allowRemove) {
			// If neither data item is a CalendarItem, the "as" cast leaves the dialog's Activity
			// null.
			return new CalendarItemDialog { Activity = (activity.DataItem ?? activity.RootActivity?.DataItem) as CalendarItem };
		}
	}
}
