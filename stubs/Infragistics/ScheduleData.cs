// Stand-in for Infragistics' schedule data layer (XamScheduleDataManager, ListScheduleDataConnector,
// resources, calendars, activities and their queries), a commercial library that can't be had here.
// The connector reads the caller's items through the default mappings: a property of the item
// that bears the field's own name (Id, Start, End, Subject, OwningCalendarId, OwningResourceId,
// Recurrence, IsVisible, Name, IsTimeZoneNeutral).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;

namespace Infragistics.Controls.Schedules
{
    internal static class DefaultMapping
    {
        /// <summary>The value of the item's property of that name, or null where it has none.</summary>
        public static object Read(object item, string field)
        {
            return item?.GetType().GetProperty(field)?.GetValue(item, null);
        }

        public static string ReadString(object item, string field) => Read(item, field)?.ToString();
    }

    public abstract class PropertyMappingCollectionBase
    {
        /// <summary>When true each field is read from the item's property of the same name.</summary>
        public bool UseDefaultMappings { get; set; }
    }

    public class ResourcePropertyMappingCollection : PropertyMappingCollectionBase { }
    public class ResourceCalendarPropertyMappingCollection : PropertyMappingCollectionBase { }
    public class AppointmentPropertyMappingCollection : PropertyMappingCollectionBase { }

    /// <summary>A person who owns calendars.</summary>
    public class Resource
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string EmailAddress { get; set; }
    }

    /// <summary>A calendar of a resource, read from its data item.</summary>
    public class ResourceCalendar
    {
        public ResourceCalendar(object dataItem)
        {
            DataItem = dataItem;
        }

        public object DataItem { get; }
        public string Id => DefaultMapping.ReadString(DataItem, nameof(Id));
        public string OwningResourceId => DefaultMapping.ReadString(DataItem, nameof(OwningResourceId));
        public string Name => DefaultMapping.ReadString(DataItem, nameof(Name));

        /// <summary>Read through to the data item's IsVisible, so toggling the item shows here; shown where the item has none.</summary>
        public bool? IsVisible
        {
            get
            {
                var prop = DataItem?.GetType().GetProperty(nameof(IsVisible));
                return prop != null ? (bool?)prop.GetValue(DataItem, null) : true;
            }
        }
    }

    /// <summary>The calendars shown together; InitialCalendarIds lists them as "resourceId[calendarId]" separated by commas.</summary>
    public class CalendarGroup
    {
        public string InitialCalendarIds { get; set; }
        public ObservableCollection<ResourceCalendar> Calendars { get; } = new ObservableCollection<ResourceCalendar>();
    }

    public abstract class ActivityBase
    {
        /// <summary>The caller's item; null for an occurrence of a series, whose item is RootActivity's.</summary>
        public object DataItem { get; internal set; }
        /// <summary>The series an occurrence belongs to; null for a root activity.</summary>
        public ActivityBase RootActivity { get; internal set; }
        public string Id { get; internal set; }
        public string Subject { get; internal set; }
        public DateTime Start { get; internal set; }
        public DateTime End { get; internal set; }
        public string OwningCalendarId { get; internal set; }
        public string OwningResourceId { get; internal set; }
        public RecurrenceBase Recurrence { get; internal set; }
        public abstract ActivityType ActivityType { get; }

        public override string ToString() => $"{Start:g}  {Subject}";
    }

    public class Appointment : ActivityBase
    {
        public override ActivityType ActivityType => ActivityType.Appointment;
    }

    public class ActivityQuery
    {
        public ActivityQuery(ActivityTypes activityTypesToQuery, DateRange dateRange, IEnumerable<ResourceCalendar> calendars)
        {
            ActivityTypesToQuery = activityTypesToQuery;
            DateRange = dateRange;
            Calendars = calendars?.ToList() ?? new List<ResourceCalendar>();
        }

        public ActivityTypes ActivityTypesToQuery { get; }
        public DateRange DateRange { get; }
        public IList<ResourceCalendar> Calendars { get; }
    }

    public class ActivityQueryResult
    {
        internal ActivityQueryResult(IList<ActivityBase> activities)
        {
            Activities = new ReadOnlyCollection<ActivityBase>(activities);
        }

        public ReadOnlyCollection<ActivityBase> Activities { get; }
    }

    /// <summary>Items sources for the resources, their calendars and the appointments.</summary>
    public class ListScheduleDataConnector
    {
        public ResourcePropertyMappingCollection ResourcePropertyMappings { get; set; }
        public ResourceCalendarPropertyMappingCollection ResourceCalendarPropertyMappings { get; set; }
        public AppointmentPropertyMappingCollection AppointmentPropertyMappings { get; set; }

        public IEnumerable ResourceItemsSource { get; set; }
        public IEnumerable ResourceCalendarItemsSource { get; set; }
        public IEnumerable AppointmentItemsSource { get; set; }

        internal ResourceCalendar FindCalendar(string resourceId, string calendarId)
        {
            bool resourceKnown = ResourceItemsSource?.Cast<object>().Any(r => DefaultMapping.ReadString(r, "Id") == resourceId) == true;
            if (!resourceKnown) return null;
            var item = ResourceCalendarItemsSource?.Cast<object>().FirstOrDefault(c =>
                DefaultMapping.ReadString(c, "Id") == calendarId && DefaultMapping.ReadString(c, "OwningResourceId") == resourceId);
            return item == null ? null : new ResourceCalendar(item);
        }

        internal IEnumerable<Appointment> ReadAppointments()
        {
            if (AppointmentItemsSource == null) yield break;
            foreach (object item in AppointmentItemsSource)
            {
                // Start and End are UTC, shown in local time, unless the item is time-zone neutral.
                bool utc = DefaultMapping.Read(item, "IsTimeZoneNeutral") as bool? != true;
                yield return new Appointment
                {
                    DataItem = item,
                    Id = DefaultMapping.ReadString(item, "Id"),
                    Subject = DefaultMapping.ReadString(item, "Subject"),
                    Start = Shown((DateTime)(DefaultMapping.Read(item, "Start") ?? DateTime.MinValue), utc),
                    End = Shown((DateTime)(DefaultMapping.Read(item, "End") ?? DefaultMapping.Read(item, "Start") ?? DateTime.MinValue), utc),
                    OwningCalendarId = DefaultMapping.ReadString(item, "OwningCalendarId"),
                    OwningResourceId = DefaultMapping.ReadString(item, "OwningResourceId"),
                    Recurrence = DefaultMapping.Read(item, "Recurrence") as RecurrenceBase
                };
            }
        }

        private static DateTime Shown(DateTime value, bool utc) => utc ? DateTime.SpecifyKind(value, DateTimeKind.Utc).ToLocalTime() : value;
    }

    /// <summary>Keeps the connector, the current user and the calendar groups, and answers activity queries.</summary>
    public class XamScheduleDataManager
    {
        public XamScheduleDataManager()
        {
            CalendarGroups.CollectionChanged += CalendarGroups_CollectionChanged;
        }

        public ListScheduleDataConnector DataConnector { get; set; }
        public string CurrentUserId { get; set; }
        public ScheduleDialogFactoryBase DialogFactory { get; set; }
        public ObservableCollection<CalendarGroup> CalendarGroups { get; } = new ObservableCollection<CalendarGroup>();

        private void CalendarGroups_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems == null) return;
            foreach (CalendarGroup group in e.NewItems)
            {
                ResolveInitialCalendars(group);
            }
        }

        private void ResolveInitialCalendars(CalendarGroup group)
        {
            if (string.IsNullOrEmpty(group.InitialCalendarIds) || DataConnector == null) return;
            foreach (string entry in group.InitialCalendarIds.Split(','))
            {
                string text = entry.Trim();
                int open = text.IndexOf('[');
                string resourceId = open < 0 ? text : text.Substring(0, open);
                string calendarId = open < 0 ? null : text.Substring(open + 1).TrimEnd(']');
                var calendar = calendarId == null ? null : DataConnector.FindCalendar(resourceId, calendarId);
                if (calendar != null) group.Calendars.Add(calendar);
            }
        }

        /// <summary>
        /// The appointments of the query's calendars that meet its range: a series gives each of its
        /// occurrences in the range, the first being the root activity and the later ones occurrences
        /// without a data item of their own.
        /// </summary>
        public ActivityQueryResult GetActivities(ActivityQuery query)
        {
            var found = new List<ActivityBase>();
            if (DataConnector == null || (query.ActivityTypesToQuery & ActivityTypes.Appointment) == 0)
                return new ActivityQueryResult(found);

            foreach (Appointment root in DataConnector.ReadAppointments())
            {
                bool inCalendars = query.Calendars.Any(c => c.Id == root.OwningCalendarId && c.OwningResourceId == root.OwningResourceId);
                if (!inCalendars) continue;

                if (root.Recurrence == null)
                {
                    if (new DateRange(root.Start, root.End).IntersectsWith(query.DateRange)) found.Add(root);
                    continue;
                }

                TimeSpan duration = root.End - root.Start;
                foreach (DateTime start in root.Recurrence.OccurrenceStarts(root.Start, query.DateRange.End))
                {
                    if (!new DateRange(start, start + duration).IntersectsWith(query.DateRange)) continue;
                    found.Add(start == root.Start ? root : new Appointment
                    {
                        RootActivity = root,
                        Id = root.Id + "@" + start.Ticks,
                        Subject = root.Subject,
                        Start = start,
                        End = start + duration,
                        OwningCalendarId = root.OwningCalendarId,
                        OwningResourceId = root.OwningResourceId
                    });
                }
            }
            return new ActivityQueryResult(found);
        }
    }

    /// <summary>Makes the element that shows an activity when the user opens it.</summary>
    public abstract class ScheduleDialogFactoryBase
    {
        public abstract ActivityTypes SupportedActivityDialogTypes { get; }

        public abstract FrameworkElement CreateActivityDialog(FrameworkElement container, XamScheduleDataManager dataManager,
            ActivityBase activity, bool allowModifications, bool allowRemove);
    }
}
