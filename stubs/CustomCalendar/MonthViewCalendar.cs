// Stand-in for the CustomCalendar month-view control (a WPF calendar that shows appointments on its
// days), which isn't served here. A plain WPF Calendar that keeps the appointments; the selected
// day's appointments are listed in its tooltip.
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Media;

namespace CustomCalendar
{
    public class Appointment
    {
        public DateTime Date { get; set; }
        public string Subject { get; set; }
        public Brush BackgroundBrush { get; set; }
    }

    public class MonthViewCalendar : Calendar
    {
        public MonthViewCalendar()
        {
            Appointments.CollectionChanged += (s, e) => ShowSelectedDayAppointments();
            SelectedDatesChanged += (s, e) => ShowSelectedDayAppointments();
        }

        public ObservableCollection<Appointment> Appointments { get; } = new ObservableCollection<Appointment>();

        private void ShowSelectedDayAppointments()
        {
            var day = SelectedDate?.Date;
            var subjects = day == null ? new string[0] : Appointments.Where(a => a.Date.Date == day).Select(a => a.Subject).ToArray();
            ToolTip = subjects.Length == 0 ? null : string.Join(Environment.NewLine, subjects);
        }
    }
}
