/*
 * Shows a backup's calendar database in an Infragistics Outlook-style calendar view and exports
 * selected items, selected calendars or all calendars. Setting CurrentParentFSI removes handlers
 * from the old calendars and casts the new item to a calendar root. It then waits for the database
 * load task before building the schedule data manager through Invoker.Start. Any IsVisible change
 * on a calendar goes through CalendarGroupPropertyChanged into UpdateCalendarProperties, which
 * recomputes the visible calendars and the flags bound to them. The selected items come from
 * either the selected time range or the selected activities, and they feed the export commands.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Diagnostics;
using Infragistics.Controls.Schedules;
using Infragistics;
using iExplorer.Database_Parsing.Backups.Calendar;
using iExplorer.Main_Window.Special_Views.Backup.Calendar;
using iExplorer.Utilities;
using iExplorer.Tasks.UserActionTasks.Calendar;
using SharpRaven.Data;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IECalendarControl.xaml
    /// </summary>
    public partial class IECalendarControl : IECenterViewAreaUserControl
    {
        private FileSystemItem _CurrentParentFSI;
        public override FileSystemItem CurrentParentFSI
        {
            get { return _CurrentParentFSI; }
            // Only a different value reaches OnCurrentParentFSIChanged, so assigning the same item
            // again does not reload the view or subscribe twice.
            set { if (!Object.Equals(_CurrentParentFSI, value)) { _CurrentParentFSI = value; OnCurrentParentFSIChanged(); OnPropertyChanged(); } }
        }

        private IEFSICalendarRoot _CalendarFSI;
        public IEFSICalendarRoot CalendarFSI
        {
            get { return _CalendarFSI; }
            // The properties notified here have no fields of their own and all read through
            // CalendarFSI, so they must be raised whenever it changes.
            set { if (!Object.Equals(_CalendarFSI, value)) { _CalendarFSI = value; OnPropertyChanged(nameof(AllCalendars)); OnPropertyChanged(nameof(AllCalendarsSelected)); OnPropertyChanged(nameof(ShowHideAllCalendarsTooltip)); OnPropertyChanged(nameof(NoCalendarsFound)); OnPropertyChanged(nameof(DatabaseLoadingFinished)); OnPropertyChanged(); } }
        }

        private List<CalendarItem> _SelectedCalendarItems;
        public List<CalendarItem> SelectedCalendarItems
        {
            get { return _SelectedCalendarItems; }
            // ExportSelectedCalendarItemsText reads this list's count, so it is notified along
            // with it.
            set { if (!Object.Equals(_SelectedCalendarItems, value)) { _SelectedCalendarItems = value; OnPropertyChanged(nameof(ExportSelectedCalendarItemsText)); OnPropertyChanged(); } }
        }

        private List<IECalendar> _SelectedCalendars;
        public List<IECalendar> SelectedCalendars
        {
            get { return _SelectedCalendars; }
            set { if (!Object.Equals(_SelectedCalendars, value)) { _SelectedCalendars = value; OnPropertyChanged(nameof(ExportSelectedCalendarsText)); OnPropertyChanged(); } }
        }

        public List<IECalendar> AllCalendars => CalendarFSI?.CalendarDatabase?.CalendarGroups;

        public string ExportSelectedCalendarItemsText => "Export " + Ext.ToQuantityNumericOrNone("Selected Item", SelectedCalendarItems?.Count) + "...";
        public string ExportSelectedCalendarsText => "Export " + Ext.ToQuantityNumericOrNone("Selected Calendar", SelectedCalendars?.Count) + "...";

        public bool AllCalendarsSelected
        {
            // A null calendar list gives false, but an empty one gives true because All holds on
            // no elements. A calendar whose IsVisible isn't exactly true counts as hidden.
            get => AllCalendars?.All(c => c.IsVisible == true) ?? false;
        }

        public string ShowHideAllCalendarsTooltip
        {
            get => (AllCalendarsSelected ? "Hide" : "Show") + " All Calendars";
        }

        private XamScheduleDataManager _DataManager;
        public XamScheduleDataManager DataManager
        {
            get { return _DataManager; }
            set { if (!Object.Equals(_DataManager, value)) { _DataManager = value; OnPropertyChanged(); } }
        }

        private OutlookCalendarViewMode _CurrentCalendarViewMode = OutlookCalendarViewMode.MonthView;
        public OutlookCalendarViewMode CurrentCalendarViewMode
        {
            get { return _CurrentCalendarViewMode; }
            set { if (_CurrentCalendarViewMode != value) { _CurrentCalendarViewMode = value; OnPropertyChanged(); } }
        }
        
        public bool DatabaseLoadingFinished => CalendarFSI?.CalendarDatabase?.DatabaseLoadingFinished == true;
        /// <summary>
        /// The &gt; binds tighter than ==, so this reads (AllCalendars?.Count &gt; 0) == false. A
        /// null list lifts the comparison to false, so a null list and an empty list both count as
        /// no calendars once loading has finished.
        /// </summary>
        public bool NoCalendarsFound => DatabaseLoadingFinished && AllCalendars?.Count > 0 == false;
        
        /// <summary>
        /// ViewModeIndexWithEnum maps index 2 to MonthView, which matches the view mode field's
        /// initial value.
        /// </summary>
        private int _calendarModeToggleIndex = 2;
        public int CalendarModeToggleIndex
        {
            get { return _calendarModeToggleIndex; }
            set
            {
                if (_calendarModeToggleIndex == value) return;
                // A value of -1 is dropped and the last valid index is kept. ViewModeIndexWithEnum
                // also returns -1 for every mode other than the three it maps.
                if (value != -1)
                {
                    _calendarModeToggleIndex = value;
                    OnCalendarModeToggleIndexChanged();
                    OnPropertyChanged();
                }
            }
        }
        private void OnCalendarModeToggleIndexChanged()
        {
            CurrentCalendarViewMode = ViewModeEnumWithIndex(CalendarModeToggleIndex);
            
            // This runs later on the calendar's dispatcher. The control is set to MonthView first
            // and then to the chosen mode, so a day or work-week choice always reaches the control
            // as a change away from month view.
            ocvCalendar.Dispatcher.BeginInvoke((Action)(() =>
            {
                ocvCalendar.CurrentViewMode = OutlookCalendarViewMode.MonthView;
                ocvCalendar.CurrentViewMode = CurrentCalendarViewMode;
            }));
        }

        public IECalendarControl()
        {
            InitializeComponent();
        }

        
        public override void OnCurrentParentFSIChanged()
        {
            // Handlers must be removed before CalendarFSI is replaced, because AllCalendars reads
            // through it and the old list can't be reached after the swap.
            AllCalendars?.ForEach(g => g.PropertyChanged -= CalendarGroupPropertyChanged);
            
            CalendarFSI = CurrentParentFSI as IEFSICalendarRoot;
            if (CalendarFSI == null) return;
            
            // The continuation runs when the load task ends, whatever its outcome. SetupCalendars
            // is handed to Invoker.Start, while NoCalendarsFound is raised directly from the
            // continuation.
            CalendarFSI.CalendarDatabase.LoadDatabaseTask.Task.ContinueWith(t =>
            {
                Invoker.Start(() =>
                {
                    SetupCalendars();
                });
                
                OnPropertyChanged(nameof(NoCalendarsFound));
            });
        }

        private void SetupCalendars()
        {
            // A single resource owns every calendar. Its Id must equal CurrentUserId and the
            // prefix used in the initial calendar ids.
            Resource resource = new Resource
            {
                EmailAddress = "Default",
                Name = "Default User",
                Id = "DefaultUser"
            };

            // For calendar ids A and B, the initial ids string becomes
            // "DefaultUser[A],DefaultUser[B]": the resource Id followed by each calendar id in
            // brackets. Any exception in this block is captured by BugTracker and is not rethrown.
            try
            {
                //Initial calendar ids to show on load
                string calendars = CalendarFSI?.CalendarDatabase?.CalendarGroups
                    ?.Select(cal => $"{resource.Id}[{cal.Id}]").Join(",");
                
                // A new manager is built each time a calendar root finishes loading. The default
                // mappings bind the resource, the calendar groups and the calendar items by the
                // library's standard property names.
                DataManager = new XamScheduleDataManager
                {
                    DataConnector = new ListScheduleDataConnector()
                    {
                        ResourceCalendarPropertyMappings = new ResourceCalendarPropertyMappingCollection { UseDefaultMappings = true },
                        ResourcePropertyMappings = new ResourcePropertyMappingCollection() { UseDefaultMappings = true },
                        AppointmentPropertyMappings = new AppointmentPropertyMappingCollection() { UseDefaultMappings = true },
                        
                        ResourceItemsSource = new[] { resource },
                        ResourceCalendarItemsSource = CalendarFSI?.CalendarDatabase?.CalendarGroups,
                        AppointmentItemsSource = CalendarFSI?.CalendarDatabase?.CalendarItems,
                    },
                    CurrentUserId = "DefaultUser",
                    DialogFactory = new CustomCalendarEventDialogFactory()
                };
                
                // The group's InitialCalendarIds decides which calendars are shown when the view
                // opens.
                DataManager?.CalendarGroups?.Add(new CalendarGroup
                {
                    InitialCalendarIds = calendars
                });

                CurrentCalendarViewMode = OutlookCalendarViewMode.MonthView;
                // The mode is reapplied to the control only when the index was not already 2.
                CalendarModeToggleIndex = 2;
                
                // Handlers are added here after each setup, and OnCurrentParentFSIChanged removes
                // them before the next root is loaded.
                AllCalendars?.ForEach(g => g.PropertyChanged += CalendarGroupPropertyChanged);
                // Builds the first visible-calendar list and refreshes the all-selected flag and
                // its tooltip.
                UpdateCalendarProperties();
            }
            catch (Exception e)
            {
                BugTracker.CaptureException(e, ErrorLevel.Error);
            }
        }
        
        private void CalendarGroupPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only visibility changes affect the selection and the toggle, so every other property
            // is ignored.
            if (e.PropertyName == nameof(IECalendar.IsVisible))
            {
                UpdateCalendarProperties();
            }
        }

        private void UpdateCalendarProperties()
        {
            SelectedCalendars = AllCalendars?.Where(c => c.IsVisible == true)?.ToList();
            // The item selection is cleared only when no calendar is visible. Otherwise it is
            // kept, even if it holds items from calendars that were just hidden.
            if (SelectedCalendars?.Any() != true)
            {
                SelectedCalendarItems = null;
            }
            
            OnPropertyChanged(nameof(AllCalendarsSelected));
            OnPropertyChanged(nameof(ShowHideAllCalendarsTooltip));
        }

        private void ExportSelectedItems_Click(object sender, RoutedEventArgs e)
        {
            UserActionExportCalendar.ExportItems(SelectedCalendarItems, null);
        }

        private void ExportSelectedCalendars_Click(object sender, RoutedEventArgs e)
        {
            UserActionExportCalendar.ExportCalendars(SelectedCalendars);
        }
        
        private void ExportAll_Click(object sender, RoutedEventArgs e)
        {
            // Exports every calendar group, whether or not it is visible.
            UserActionExportCalendar.ExportCalendars(CalendarFSI.CalendarDatabase.CalendarGroups);
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // The event is marked handled before the browser is started. A failure to start shows
            // an alert that includes the URI.
            e.Handled = true;
            try
            {
                Process.Start(new ProcessStartInfo(e.Uri.ToString()));
            }
            catch
            {
                Utilities.Alert.Alert.Show("iExplorer - Navigate to Webpage", "An error occurred while navigating to the following webpage:" + e.Uri.ToString());
            }
        }

        private void ocvCalendar_SelectedTimeRangeChanged(object sender, NullableRoutedPropertyChangedEventArgs<DateRange> e)
        {
            // A cleared range leaves the previous item selection as it was.
            if (!e.NewValue.HasValue) return;
            
            // The query covers the given range and every visible calendar across all of the
            // manager's groups.
            ActivityQueryResult query = DataManager.GetActivities(new ActivityQuery(ActivityTypes.All, e.NewValue.Value,
                    DataManager.CalendarGroups.SelectMany(g => g.Calendars).Where(c => c.IsVisible == true)));
            
            // An activity without its own DataItem takes its root activity's DataItem. Cast throws
            // if a data item isn't a CalendarItem. A series is taken once, however many of its
            // occurrences fall in the range.
            SelectedCalendarItems = query.Activities.Select(a => a.DataItem ?? a.RootActivity.DataItem).Cast<CalendarItem>().Distinct().ToList();
        }

        private void ocvCalendar_SelectedActivitiesChanged(object sender, SelectedActivitiesChangedEventArgs e)
        {
            // Uses the same DataItem mapping as the range handler, applied to the activities the
            // user selected in the view.
            SelectedCalendarItems = ocvCalendar.SelectedActivities.Select(a => a.DataItem ?? a.RootActivity.DataItem).Cast<CalendarItem>().Distinct().ToList();
        }
        
        /// <summary>
        /// The order 0, 1, 2 must match the toggle index that CalendarModeToggleIndex receives.
        /// </summary>
        private int ViewModeIndexWithEnum(OutlookCalendarViewMode ocvm)
        {
            switch (ocvm)
            {
                case OutlookCalendarViewMode.DayViewDay: return 0;
                case OutlookCalendarViewMode.DayViewWorkWeek: return 1;
                case OutlookCalendarViewMode.MonthView: return 2;
                default: return -1;
            }
        }
        
        private OutlookCalendarViewMode ViewModeEnumWithIndex(int idx)
        {
            // Scans every enum value for one whose mapped index equals idx. An index with no match
            // yields the enum's default value.
            return ((OutlookCalendarViewMode[])Enum.GetValues(typeof(OutlookCalendarViewMode))).ToList()
                .FirstOrDefault(x => ViewModeIndexWithEnum(x) == idx);
        }

        private void ToggleSelectAllCalendars_Click(object sender, RoutedEventArgs e)
        {
            // Hides all calendars when all are visible and shows all otherwise. Each calendar that
            // raises an IsVisible change reruns UpdateCalendarProperties through its handler.
            bool newVal = !AllCalendarsSelected;
            AllCalendars?.ForEach(c => c.IsVisible = newVal);
        }
    }
}
