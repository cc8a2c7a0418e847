/*
 * Displays a parsed calendar database, with its groups in a grid and its events as appointments on
 * a month calendar, and exports events to ICS files. SetCurrentParentFSI parses the database and
 * binds the groups. It rebuilds the appointments through AddEventsToCalendar and moves the
 * calendar to today. Three export buttons check registration and then export the selected events,
 * the selected group, or every group into one file each. Each export runs inside
 * MPStatusManager.SimpleStatusBlock and goes through ExportCalendarToICS, which writes a temp file
 * and copies it over the target.
 */
using Microsoft.Win32;
using System;
using System.IO;

using System.Text;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.Calendar;

using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using iExplorer.Utilities;
using CustomCalendar;
using Microsoft.Windows.Controls.Primitives;
using Selmelin;
using Microsoft.Windows.Controls;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for CalendarControl.xaml
	/// </summary>
	internal partial class IECalendarControl : IECenterViewAreaUserControl
	{
		private IEFileSystemItem _currentFSI;
		/// <summary>
		/// Set by SetCurrentParentFSI. AddEventsToCalendar and ExportAllCalendars read it, so they
		/// rely on that call having run first.
		/// </summary>
		public IEFSICalendarRoot calFSI;
		public List<IECalendarEventItem> exportItems ;
        public string filePath;
		public IECalendarControl(IETabItemControl tic)
			: base(tic)
		{
			this.InitializeComponent();
			IECalendarDetailsControl1.ParentCalendarControl = this;
		}
        #region IECenterViewAreaUserControl Members

        public override void SetCurrentParentFSI(IEFileSystemItem fsi)
        {
        	// A direct cast, so any item that is not an IEFSICalendarRoot throws
        	// InvalidCastException here.
        	calFSI = (IEFSICalendarRoot)fsi;
        	calFSI.CalendarDatabase.ParseIfNeeded();
        	IECalendarDetailsControl1.calendarGroupsDataGrid.ItemsSource = calFSI.CalendarDatabase.CalendarGroups;
        	if (IECalendarDetailsControl1.calendarGroupsDataGrid.Items.Count > 0)
        	{
        		IECalendarDetailsControl1.calendarGroupsDataGrid.SelectedIndex = 0;
        	}
        	// Appointments are cleared only inside AddEventsToCalendar, so when CalendarItems is
        	// null the calendar keeps whatever appointments it already had.
        	if (calFSI.CalendarDatabase.CalendarItems != null)
        	{
        		AddEventsToCalendar();
        	}
        	// SelectedDate highlights today and DisplayDate scrolls the month view to it.
        	this.IECalendarDetailsControl1.calendar.SelectedDate = DateTime.Now.Date;
        	this.IECalendarDetailsControl1.calendar.DisplayDate = DateTime.Now.Date;
        }
        /// <summary>
        /// Rebuilds every appointment from scratch and adds each shown date to the event's
        /// frequencyDates. An event is shown if it has a summary or its start is DateTime.MinValue.
        /// Its colour comes from the first group other than "(All)" that contains it. If no such
        /// group exists, cal keeps the value from an earlier event, or for the first one uses the
        /// group that contains it, such as "(All)".
        /// </summary>
        private void AddEventsToCalendar()
        {
        	IECalendarGroup cal = null;
        	IECalendarDetailsControl1.calendar.Appointments.Clear();
        	foreach (var e in this.calFSI.CalendarDatabase.CalendarItems)
            {
                if (!string.IsNullOrEmpty(e.Summary) || e._dateStart.Equals(DateTime.MinValue))
                {
                	// Groups are scanned in CalendarGroups order. A match in a group not named
                	// "(All)" wins and ends the scan. A match in "(All)" is kept only while cal is
                	// still null.
                	foreach (IECalendarGroup c in calFSI.CalendarDatabase.CalendarGroups)
					{
						if (c._name != "(All)" && c._children.Contains(e))
						{
							cal = c;
							break;
						}
						if (cal == null && c._children.Contains(e))
						{
							cal = c;
						}
					}
                	
                	CreateCalendarEventItem(e._dateStart, e.Summary, cal._color);
                	e.frequencyDates.Add(e._dateStart);
                	// A non-repeating event that ends on a later day gets one appointment per
                	// following day, with the end day included. For example, a start on the 1st at
                	// 10:00 and an end on the 3rd gives appointments on the 2nd and the 3rd at
                	// 10:00, because the stop flag is set only after the compare reaches the end
                	// day and that day is still added.
                	if(!e._isRepeating && !e._dateEnd.Equals(DateTime.MinValue))
                	{
                		if(!e._dateStart.Date.Equals(e._dateEnd.Date))
                		{
                			Boolean loop = true;
                			DateTime currentDate = e._dateStart;
                			while(loop)
                			{
                				currentDate = currentDate.AddDays(1);
                				int dateResult = DateTime.Compare(currentDate.Date, e._dateEnd.Date);
                				if(dateResult >=0)
                				{
                					loop = false;
                				}
                				CreateCalendarEventItem(currentDate, e.Summary, cal._color);
                				e.frequencyDates.Add(currentDate);
                			}
                		}
                	}
                	// Each pass advances the date, then adds it, so the occurrence on the
                	// frequency end date is included. For example, Every_Week starting on the 1st
                	// with a frequency end on the 15th adds the 8th and then the 15th. Every_Month
                	// uses AddMonths, which clamps to the month's last day, so the 31st becomes
                	// the 28th or 29th in February. The count check sets the stop flag only after
                	// more than 100 passes, and that pass still adds its date.
                	if(e._isRepeating)
                	{
                		Boolean loop = true;
                			DateTime currentDate = e._dateStart;
                			int count = 0;
                		while(loop)
                		{
                			switch(e.Frequency)
                			{
                				case MPUtilities.CalendarEventItemFrequency.None:
                					loop = false;
                					break;
                				case MPUtilities.CalendarEventItemFrequency.Every_Day:
                					currentDate = currentDate.AddDays(1);
                					break;
                				case MPUtilities.CalendarEventItemFrequency.Every_Week:
                					currentDate = currentDate.AddDays(7);
                					break;
                				case MPUtilities.CalendarEventItemFrequency.Every_2_Weeks:
                					currentDate = currentDate.AddDays(14);
                					break;
                				case MPUtilities.CalendarEventItemFrequency.Every_Month:
                					currentDate = currentDate.AddMonths(1);
                					break;
                				case MPUtilities.CalendarEventItemFrequency.Every_Year:
                					currentDate = currentDate.AddYears(1);
                					break;
                				default:
                					loop = false;
                					break;
                			}
                			int dateResult = DateTime.Compare(currentDate.Date, e._frequencyDateEnd.Date);
                			if(dateResult >=0 || count > 100) //Kind of a default max add
                			{
                				loop = false;
                			}
                			CreateCalendarEventItem(currentDate, e.Summary, cal._color);
                			e.frequencyDates.Add(currentDate);
                			count++;
                		}
                	}
                }
            }
        }
        
        /// <summary>
        /// The colour reaches the brush converter as System.Drawing.Color.Name, which is the known
        /// colour name or an ARGB hex string for other colours.
        /// </summary>
        private void CreateCalendarEventItem(DateTime eventDate, string eventSummary, Color eventColor)
        {
        	Appointment newItem = new Appointment();
        	newItem.Date = eventDate;
        	newItem.Subject = eventSummary;
        	newItem.BackgroundBrush = MPUtilities.ConvertColorStringToBrush(eventColor.Name);
        	this.IECalendarDetailsControl1.calendar.Appointments.Add(newItem);
        }
        
        public IEFileSystemItem getCurrentFSI()
        {
            return _currentFSI;
        }
        private void btn_ExportSelectedEvents_Click(object sender, RoutedEventArgs e)
        {
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                IERegisterWindowDialog dlgRegisterWindow = new IERegisterWindowDialog();
                dlgRegisterWindow.ShowModal();
                return;
            }
            // Needs at least one selected event and a selected group. The group supplies the
            // default file name and the X-WR-CALNAME line, while only the selected events are
            // written.
            if (IECalendarDetailsControl1.calendarEventsDataGrid.SelectedItems.Count > 0)
            {
                IECalendarGroup calendar = IECalendarDetailsControl1.calendarGroupsDataGrid.SelectedItem as IECalendarGroup;
                if (calendar != null)
                {
                    IEnumerable events = IECalendarDetailsControl1.calendarEventsDataGrid.SelectedItems;
                    if (events != null)
                    {
                        ExportCalendarEvents(calendar, events);
                    }
                }
            }
            else { NoCalendarItemSelectionMade(); }
        }
        
        private void btn_ExportSelectedCalendar_Click(object sender, RoutedEventArgs e)
        {
        	 if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                IERegisterWindowDialog dlgRegisterWindow = new IERegisterWindowDialog();
                dlgRegisterWindow.ShowModal();
                return;
            }
        		// The count check accepts any selection, but only SelectedItem, the current single
        		// item, is exported.
        		if (IECalendarDetailsControl1.calendarGroupsDataGrid.SelectedItems.Count > 0)
            {
                IECalendarGroup calendar = IECalendarDetailsControl1.calendarGroupsDataGrid.SelectedItem as IECalendarGroup;
                if (calendar != null)
                {
                    ExportOneCalendar(calendar);
                }
            }
            else { NoCalendarItemSelectionMade(); }
        }
        
        private void btn_ExportAll_Click(object sender, RoutedEventArgs e)
        {
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                IERegisterWindowDialog dlgRegisterWindow = new IERegisterWindowDialog();
                dlgRegisterWindow.ShowModal();
                return;
            }
            // Exports only when at least one group exists. With none, the user sees the "no
            // selection" message.
            if (IECalendarDetailsControl1.calendarGroupsDataGrid.Items.Count > 0)
            {
                ExportAllCalendars();
            }
            else
            { NoCalendarItemSelectionMade(); }
        }

        
        /// <summary>
        /// The save dialog defaults to the group name, or "Exported Calendar items" when the name
        /// is null or empty.
        /// </summary>
        private void ExportCalendarEvents(IECalendarGroup calendar, IEnumerable events)
        {
            SaveFileDialog sfd = new SaveFileDialog();
            sfd.Filter = "ICS Files|*.ics";
            if (calendar._name != null && calendar._name.Length > 0)
            {
                sfd.FileName = calendar._name;
            }
            else
            {
                sfd.FileName = "Exported Calendar items";
            }
            sfd.Title = "Save calendar events to ICS";
            if (sfd.ShowDialog() == true)
            {
                // The lambda reads sfd.FileName after the dialog has closed, so it uses the path
                // the user confirmed.
                Selmelin.MPStatusManager.SimpleStatusBlock("Exporting Calendar Items", () =>
                                                             {
                                                                 ExportCalendarToICS(calendar, sfd.FileName, events);
                                                             });
            }
        }
        
        private void ExportOneCalendar(IECalendarGroup calendar)
        {
            SaveFileDialog sfd = new SaveFileDialog();
            sfd.Filter = "ICS Files|*.ics";
            if (calendar._name != null && calendar._name.Length > 0)
            {
                sfd.FileName = calendar._name;
            }
            else
            {
                sfd.FileName = "Exported Calendar items";
            }
            sfd.Title = "Save As";
            if (sfd.ShowDialog() == true)
            {
                Selmelin.MPStatusManager.SimpleStatusBlock("Exporting Calendar Items", () =>
                                                             {
                                                                 ExportCalendarToICS(calendar, sfd.FileName);
                                                             });
            }
        }
        
        private void ExportAllCalendars()
        {
            var fbd = new System.Windows.Forms.FolderBrowserDialog();
            fbd.Description = "Each calendar will be saved to an ICS file. Please choose the folder where they will be saved.";
            System.Windows.Forms.DialogResult result = fbd.ShowDialog();
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                Selmelin.MPStatusManager.SimpleStatusBlock("Exporting Calendar Items", () =>
                                                             {
                                                                 string folderSelected = fbd.SelectedPath;
																 // Export Calendars
																 foreach (IECalendarGroup cal in calFSI.CalendarDatabase.CalendarGroups)
																 {
																 	// Invalid file name characters in the group name
																 	// become underscores, and a null name gives just
																 	// ".ics".
																 	string baseName = ToFileName(cal._name);
																 	string calendarName = baseName + ".ics";
																 	string fullPathToCalendar = Path.Combine(folderSelected, calendarName);

																 	// Existing files are never overwritten. If
																 	// "Work.ics" exists, the loop tries "Work - 1.ics",
																 	// then "Work - 2.ics", and so on until it finds a
																 	// free name.
																 	int ix = 1;
																 	while (File.Exists(fullPathToCalendar))
																 	{
																 		calendarName = string.Format("{0} - {1}.ics", baseName, ix);
																 		fullPathToCalendar = Path.Combine(folderSelected, calendarName);
																 		ix++;
                                                                     }
																 	ExportCalendarToICS(cal, fullPathToCalendar);
																 }
                                                             });
            }
        }



        /// <summary>
        /// Replaces every character that Path.GetInvalidFileNameChars lists with '_', so "A:B"
        /// becomes "A_B". Null input returns an empty string.
        /// </summary>
        private static string ToFileName(string name)
        {
            if (name == null)
            {
                return string.Empty;
            }
            char[] invalid = Path.GetInvalidFileNameChars();
            StringBuilder sb = new StringBuilder(name.Length);
            foreach (char c in name)
            {
                sb.Append(Array.IndexOf(invalid, c) >= 0 ? '_' : c);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Builds the whole ICS file in a temp file and only then copies it over fullPath, so the
        /// target is replaced in one step at the end. The header lines come first, then
        /// X-WR-CALNAME if the group has a name, then each event's GetICSString text in order, then
        /// END:VCALENDAR.
        /// </summary>
        private void ExportCalendarToICS(IECalendarGroup calendar, string fullPath,
            IEnumerable selectedEvents = null)
        {
            string tempPath = MPUtilities.ReturnTempFilePath(".ics");
            File.AppendAllText(tempPath, "BEGIN:VCALENDAR" + Environment.NewLine, Encoding.UTF8);
            File.AppendAllText(tempPath, "VERSION:2.0" + Environment.NewLine, Encoding.UTF8);
            File.AppendAllText(tempPath, "PRODID:-//Selmelin LLC//NONSGML iExplorer//EN" + Environment.NewLine, Encoding.UTF8);
            if (calendar._name != null)
            {
                string calendarName = calendar._name;
                // The calendar name passes through the same ICS sanitiser as the event text before
                // it goes into X-WR-CALNAME.
                calendarName = IECalendarEventItem.SanitizeForICS(calendarName);
                string s = string.Format("X-WR-CALNAME:{0}{1}", calendarName, Environment.NewLine);
                File.AppendAllText(tempPath, s, Encoding.UTF8);
            }
            // A null selectedEvents means the group's whole _children list is exported. Null
            // entries and objects that are not IECalendarEventItem are skipped.
            IEnumerable eventsEnumerator = selectedEvents;
            if (eventsEnumerator == null)
            {
                eventsEnumerator = calendar._children;
            }
            foreach (object eventObj in eventsEnumerator)
            {
                if (eventObj != null)
                {
                    IECalendarEventItem eventItem = eventObj as IECalendarEventItem;
                    if (eventItem != null)
                    {
                        string itemString = eventItem.GetICSString();
                        File.AppendAllText(tempPath, itemString, Encoding.UTF8);
                    }
                }
            }
            File.AppendAllText(tempPath, "END:VCALENDAR", Encoding.UTF8);
            // The third argument is true, so an existing file at fullPath is overwritten.
            File.Copy(tempPath, fullPath, true);
            return;
        }

		/// <summary>
		/// Shown when an export button finds nothing to export. It has only an OK button.
		/// </summary>
		private void NoCalendarItemSelectionMade()
		{
			MPMessageBox dlg = new MPMessageBox();
			dlg.Owner = App.Current.MainWindow;
			dlg.Title = "iExplorer - Export Calendar";
			dlg.MessageBodyText = "There are no calendar items currently selected.\n\nPlease select one or more calendar items and try again.";
			dlg.LeftButtonVisibility = false;
			dlg.RightButtonText = "OK";
			dlg.DontShowText = null;
			dlg.Display();
		}
        /// <summary>
        /// This view never asks the host for a progress overlay.
        /// </summary>
        public override bool NeedsProgressOverlay
        {
            get { return false; }
        }
        public override string ProgressOverlayText
        {
            get { return "Performing backup, please wait"; }
        }

        #endregion

    }
}
