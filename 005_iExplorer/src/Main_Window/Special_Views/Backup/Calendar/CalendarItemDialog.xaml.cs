/*
 * A user control that shows one CalendarItem. Its Activity setter raises PropertyChanged only on a
 * real change, so bindings refresh once per new item. The export button passes that single item,
 * with its Summary, to the calendar export task.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.Calendar;
using iExplorer.Tasks.UserActionTasks.Calendar;

namespace iExplorer.Main_Window.Special_Views.Backup.Calendar {

	public partial class CalendarItemDialog: UserControl, INotifyPropertyChanged {
		private CalendarItem cal;
		public CalendarItem Activity {
			get => cal;
			set {
				if (object.Equals(cal, value)) return;

				cal = value;
				OnPropertyChanged(nameof(Activity));
			}
		}

		public CalendarItemDialog() {
			this.InitializeComponent();
		}

		private void btnExport_Click(object sender, RoutedEventArgs e) {
			// Activity must be set first, because Summary is read from it directly.
			UserActionExportCalendar.ExportItems(new List<CalendarItem> {Activity}, Activity.Summary);
		}

		[field: NonSerialized]
		public event PropertyChangedEventHandler PropertyChanged;

		public virtual void OnPropertyChanged(string propertyName) {
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
