/*
 * Exports calendar data to iCalendar files as a user-action task. ExportItems writes chosen items
 * to one .ics file picked in a save dialog; ExportCalendars writes each calendar to its own .ics
 * file in a picked folder. Both check registration and an empty selection, then build an instance
 * with only one of the two lists set and start it. StartAction runs on the task; each file is
 * written by a child IETask pushed to ChildTasks and awaited. Continuations then report failed
 * children, reveal the output on success and always show the completion snack.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using iExplorer.Database_Parsing.Backups.Calendar;
using iExplorer.Tasks.UserActionTasks;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;
using Ical.Net.Serialization.iCalendar.Serializers;

namespace iExplorer.Tasks.UserActionTasks.Calendar
{
	public class UserActionExportCalendar : UserActionTask
	{
		const string FileExtension = ".ics";
		
		List<CalendarItem> _calendarItems;
		List<IECalendar> _calendars;
		string _calendarName;
		string _targetFilePath;
		string _targetDirectory;
		
		public override string CompletionSnack
		{
			get { return !Task.IsCanceled ? "Calendar export complete" : "Calendar export cancelled"; }
		}
		
		public override string Description
		{
			get { return "Exporting Calendar: "; }
		}
		
		public List<CalendarItem> CalendarItems
		{
			get { return _calendarItems; }
			private set
			{
				if (object.Equals(_calendarItems, value)) return;
				_calendarItems = value;
				OnPropertyChanged("CalendarItems");
			}
		}

		public List<IECalendar> Calendars
		{
			get { return _calendars; }
			private set
			{
				if (object.Equals(_calendars, value)) return;
				_calendars = value;
				OnPropertyChanged("Calendars");
			}
		}

		public string CalendarName
		{
			get { return _calendarName; }
			private set
			{
				if (string.Equals(_calendarName, value, StringComparison.Ordinal)) return;
				_calendarName = value;
				OnPropertyChanged("CalendarName");
			}
		}

		public string TargetFilePath
		{
			get { return _targetFilePath; }
			private set
			{
				if (string.Equals(_targetFilePath, value, StringComparison.Ordinal)) return;
				_targetFilePath = value;
				OnPropertyChanged("TargetFilePath");
			}
		}

		public string TargetDirectory
		{
			get { return _targetDirectory; }
			private set
			{
				if (string.Equals(_targetDirectory, value, StringComparison.Ordinal)) return;
				_targetDirectory = value;
				OnPropertyChanged("TargetDirectory");
			}
		}

		public override bool HasFiniteProgress { get { return false; } }

		#region Public Actions

		public static void ExportItems(List<CalendarItem> calendarItems, string name = null)
		{
			// A true result from the registration check ends the export before any dialog appears.
			if(RegistrationManager.AssertRegistrationRequired(false, "Calendar Export"))
				return;
			
			if((calendarItems?.Count ?? 0) <= 0)
			{
				Snack.QueueMessage("Cannot export empty selection", false);
				return;
			}

			// The extension is appended before sanitizing, so "Work" suggests "Work.ics" and the
			// default name becomes "iExplorer - Exported Calendar Items.ics".
			var targetFilePath = PromptForFilePath(Ext.SanitizeFilename((name ?? "iExplorer - Exported Calendar Items") + FileExtension));

			// Null means the dialog was cancelled or an existing file could not be removed.
			if(targetFilePath == null)
				return;

			new UserActionExportCalendar
			{
				CalendarItems = calendarItems,
				TargetFilePath = targetFilePath
			}.Start();
		}
		
		public static void ExportCalendars(List<IECalendar> calendars)
		{
			if(RegistrationManager.AssertRegistrationRequired(false, "Calendar Export"))
				return;
			
			if((calendars?.Count ?? 0) <= 0)
			{
				Snack.QueueMessage("Cannot export empty selection", false);
				return;
			}
			
			var fbd = new FolderBrowserDialog();
			fbd.Description = "Select destination directory";
			
			if(fbd.ShowDialog() != DialogResult.OK)
				return;

			new UserActionExportCalendar
			{
				Calendars = calendars,
				TargetDirectory = fbd.SelectedPath
			}.Start();
		}
		
		/// <summary>
		/// Returns the chosen path only after any existing file there has been deleted, or null if
		/// the user cancels or deletion fails.
		/// </summary>
		static string PromptForFilePath(string placeholderName)
		{
			var saveFileDialog = new SaveFileDialog
			{
				Title = "Save As",
				Filter = "iCalendar Files|*.ics",
				FileName = placeholderName,
			};
			
			if (saveFileDialog.ShowDialog() != DialogResult.OK)
				return null;

			if (!MPUtilities.DeleteFileForOverwriteOrAlert(saveFileDialog.FileName))
				return null;

			return saveFileDialog.FileName;
		}
		#endregion
		
		/// <summary>
		/// Private constructor: the Task is created here but not started, so the continuations are
		/// attached before Start runs it.
		/// </summary>
		UserActionExportCalendar() : base(null)
		{
			Task = new Task(StartAction);
			
			Task.ContinueWith(t2 =>
			{
				// A cancelled child means no error report is shown.
				if(ChildTasks.Any(x => x.Task.IsCanceled))
					return;
				
				if (ChildTasks.Any(x => x.Task.IsFaulted))
				{
					var preamble = "Export completed with the following errors: \r\n\r\n";
					var exceptionsStrings = "";
					var errorTasks = ChildTasks.Where(x => x.Task.IsFaulted);
					// Joins the first message of each failed child's exception with blank lines;
					// for two failed files the alert reads the preamble, message one, an empty
					// line, then message two.
					exceptionsStrings = errorTasks.Select(x => x.Task.Exception.Messages().First()).Join("\r\n\r\n");
					
					Alert.Show("Calendar Export Complete", preamble + exceptionsStrings);
				}

			}, TaskContinuationOptions.NotOnCanceled);
			
			// TargetFilePath is set for item export; calendar export falls back to the folder.
			Task.ContinueWith(t => { MPUtilities.RevealInExplorer(TargetFilePath ?? TargetDirectory); }, TaskContinuationOptions.OnlyOnRanToCompletion);
			// Has no continuation option, so the snack appears whatever the outcome.
			Task.ContinueWith(t => { ShowCompletionSnack(); });
		}

		void StartAction()
		{
			// The factories set only one list, so only one of these branches runs per task.
			if(CalendarItems != null)
				ExportItemsAction();

			if(Calendars != null)
				ExportCalendarsAction();
		}
		
		void ExportItemsAction()
		{
			ExportCalendarToICS(TargetFilePath, CalendarItems);
		}
		
		void ExportCalendarsAction()
		{
			foreach(var cal in Calendars)
			{
				// The file name comes from the sanitized calendar name plus .ics, passed through
				// Ext.IncrementFilePathIfNeeded before writing.
				var calendarFilePath = Ext.IncrementFilePathIfNeeded(Path.Combine(TargetDirectory, Ext.SanitizeFilename(cal.Name) + FileExtension));
				ExportCalendarToICS(calendarFilePath, cal.Children, cal.Name);
			}
		}
		
		void ExportCalendarToICS(string filePath, IEnumerable<CalendarItem> calendarItems, string calendarName = null)
		{
			// Checked before each file, so a cancellation stops the export before the next
			// calendar is written.
			CancelToken.ThrowIfCancellationRequested();
			
			var createTask = new IETask(() =>
			{
				var iCal = new Ical.Net.Calendar();
				
				iCal.ProductId = "-//Selmelin LLC//NONSGML iExplorer//EN";

				// Only per-calendar exports receive a display name for the calendar.
				if (calendarName != null)
					iCal.AddProperty("X-WR-CALNAME", calendarName);
				
				// Appointments become events and tasks become to-dos; items of any other activity
				// type are left out.
				calendarItems
					.Where(ci => ci.ActivityType == Infragistics.Controls.Schedules.ActivityType.Appointment)
					.ForEach(ci => iCal.Events.Add(ci.ICalNetEvent));
				
				calendarItems
					.Where(ci => ci.ActivityType == Infragistics.Controls.Schedules.ActivityType.Task)
					.ForEach(ci => iCal.Todos.Add(ci.ICalNetTodo));
				
				var serializer = new CalendarSerializer(new Ical.Net.Serialization.SerializationContext());
				
				// File.CreateText creates or truncates the file; the serializer writes UTF-8 into
				// its underlying stream.
				using (var streamWriter = File.CreateText(filePath))
				{
					serializer.Serialize(iCal, streamWriter.BaseStream, Encoding.UTF8);
				}
			}, "Saving " + Path.GetFileName(filePath));

			// The child is pushed before it runs, so the failure continuation can inspect it;
			// StartAndWait blocks until this file is written.
			ChildTasks.Push(createTask);
			createTask.StartAndWait();

			CancelToken.ThrowIfCancellationRequested();
		}
	}
}
