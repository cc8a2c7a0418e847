// Stand-in for Infragistics' XamOutlookCalendarView, a commercial schedule control that can't be
// had here. A plain control: a date picker beside the list of the activities in the chosen day,
// work week or month, queried from its data manager's visible calendars; opening an activity
// shows the data manager's dialog factory's element in a window.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Infragistics
{
    public class NullableRoutedPropertyChangedEventArgs<T> : RoutedEventArgs where T : struct
    {
        public NullableRoutedPropertyChangedEventArgs(T? oldValue, T? newValue)
        {
            OldValue = oldValue;
            NewValue = newValue;
        }

        public T? OldValue { get; }
        public T? NewValue { get; }
    }
}

namespace Infragistics.Controls.Schedules
{
    public enum OutlookCalendarViewMode
    {
        DayViewDay,
        DayViewWorkWeek,
        DayViewWeek,
        ScheduleViewDay,
        MonthView
    }

    public class SelectedActivitiesChangedEventArgs : EventArgs
    {
    }

    public class XamOutlookCalendarView : ContentControl
    {
        public static readonly DependencyProperty DataManagerProperty = DependencyProperty.Register(
            nameof(DataManager), typeof(XamScheduleDataManager), typeof(XamOutlookCalendarView),
            new PropertyMetadata(null, (d, e) => ((XamOutlookCalendarView)d).Refresh()));

        public static readonly DependencyProperty CurrentViewModeProperty = DependencyProperty.Register(
            nameof(CurrentViewMode), typeof(OutlookCalendarViewMode), typeof(XamOutlookCalendarView),
            new PropertyMetadata(OutlookCalendarViewMode.MonthView, (d, e) => ((XamOutlookCalendarView)d).Refresh()));

        private readonly Calendar _datePicker = new Calendar();
        private readonly ListBox _activityList = new ListBox { SelectionMode = SelectionMode.Extended };
        private DateRange? _selectedTimeRange;

        public XamOutlookCalendarView()
        {
            _datePicker.SelectedDate = DateTime.Today;
            _datePicker.SelectedDatesChanged += (s, e) => Refresh();
            _activityList.SelectionChanged += ActivityList_SelectionChanged;
            _activityList.MouseDoubleClick += ActivityList_MouseDoubleClick;
            var panel = new DockPanel();
            DockPanel.SetDock(_datePicker, Dock.Left);
            panel.Children.Add(_datePicker);
            panel.Children.Add(_activityList);
            Content = panel;
        }

        public XamScheduleDataManager DataManager
        {
            get => (XamScheduleDataManager)GetValue(DataManagerProperty);
            set => SetValue(DataManagerProperty, value);
        }

        public OutlookCalendarViewMode CurrentViewMode
        {
            get => (OutlookCalendarViewMode)GetValue(CurrentViewModeProperty);
            set => SetValue(CurrentViewModeProperty, value);
        }

        public ObservableCollection<ActivityBase> SelectedActivities { get; } = new ObservableCollection<ActivityBase>();

        /// <summary>The range of the chosen date in the current view mode.</summary>
        public DateRange? SelectedTimeRange
        {
            get => _selectedTimeRange;
            private set
            {
                if (Nullable.Equals(_selectedTimeRange, value)) return;
                var old = _selectedTimeRange;
                _selectedTimeRange = value;
                SelectedTimeRangeChanged?.Invoke(this, new NullableRoutedPropertyChangedEventArgs<DateRange>(old, value));
            }
        }

        public event EventHandler<NullableRoutedPropertyChangedEventArgs<DateRange>> SelectedTimeRangeChanged;
        public event EventHandler<SelectedActivitiesChangedEventArgs> SelectedActivitiesChanged;

        private DateRange RangeFor(DateTime day)
        {
            switch (CurrentViewMode)
            {
                case OutlookCalendarViewMode.DayViewDay:
                case OutlookCalendarViewMode.ScheduleViewDay:
                    return new DateRange(day, day.AddDays(1));
                case OutlookCalendarViewMode.DayViewWorkWeek:
                case OutlookCalendarViewMode.DayViewWeek:
                    // The week here always starts on Monday and the work week is always its first
                    // five days, whatever the culture: a Wednesday (DayOfWeek 3) steps back (3 +
                    // 6) % 7 = 2 days to its Monday, and a Sunday (0) steps back 6. Infragistics
                    // takes the first day of the week and the work days from its schedule
                    // settings.
                    DateTime monday = day.AddDays(-(((int)day.DayOfWeek + 6) % 7));
                    return new DateRange(monday, monday.AddDays(CurrentViewMode == OutlookCalendarViewMode.DayViewWorkWeek ? 5 : 7));
                default:
                    DateTime first = new DateTime(day.Year, day.Month, 1);
                    return new DateRange(first, first.AddMonths(1));
            }
        }

        private void Refresh()
        {
            DateRange range = RangeFor((_datePicker.SelectedDate ?? DateTime.Today).Date);
            var manager = DataManager;
            // A calendar shown or hidden through its item lists its activities anew.
            foreach (var item in manager?.CalendarGroups.SelectMany(g => g.Calendars).Select(c => c.DataItem).OfType<INotifyPropertyChanged>() ?? Enumerable.Empty<INotifyPropertyChanged>())
            {
                item.PropertyChanged -= CalendarItem_PropertyChanged;
                item.PropertyChanged += CalendarItem_PropertyChanged;
            }
            // The list is a copy made by this call, so activities added, removed or moved later
            // show only on the next Refresh. Refresh runs on a new date, view mode or data
            // manager, or when a calendar's IsVisible changes. The library's views follow changes
            // to their activity data.
            _activityList.ItemsSource = manager == null ? null : manager.GetActivities(new ActivityQuery(ActivityTypes.All, range,
                manager.CalendarGroups.SelectMany(g => g.Calendars).Where(c => c.IsVisible == true))).Activities.OrderBy(a => a.Start).ToList();
            SelectedTimeRange = range;
        }

        private void CalendarItem_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(ResourceCalendar.IsVisible)) Refresh();
        }

        private void ActivityList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            SelectedActivities.Clear();
            foreach (ActivityBase activity in _activityList.SelectedItems) SelectedActivities.Add(activity);
            SelectedActivitiesChanged?.Invoke(this, new SelectedActivitiesChangedEventArgs());
        }

        private void ActivityList_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var activity = _activityList.SelectedItem as ActivityBase;
            var factory = DataManager?.DialogFactory;
            if (activity == null || factory == null) return;
            var type = activity.ActivityType == ActivityType.Task ? ActivityTypes.Task : ActivityTypes.Appointment;
            if ((factory.SupportedActivityDialogTypes & type) == 0) return;
            var dialog = factory.CreateActivityDialog(this, DataManager, activity, false, false);
            if (dialog == null) return;
            new Window { Content = dialog, Owner = Window.GetWindow(this), SizeToContent = SizeToContent.WidthAndHeight, Title = activity.Subject }.Show();
        }
    }
}
