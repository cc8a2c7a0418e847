/*
 * Exports a selection of call history items to either a CSV file or a fixed-width text file chosen
 * through a save dialog. The static ExportCalls checks registration and non-empty input, asks for
 * a path, removes any existing file there, then builds an instance and starts it. The constructor
 * attaches continuations that alert on faulted child tasks, reveal the file on success and show
 * the completion snack in every case. ExportCallsAction runs the chosen writer as a single child
 * task. Both writers take their columns from Headers and GetColumnValues by position and advance
 * ProgressValue once per call.
 */
using iExplorer.Database_Parsing.Backups.Call_History;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using PhoneNumbers;
using Task = System.Threading.Tasks.Task;

namespace iExplorer.Tasks.UserActionTasks.Call_History
{
	public class UserActionExportCallHistory : UserActionTask
	{
		List<IECallHistoryItem> _calls;
		CallHistoryExportType _exportType;
		string _targetFilePath;

		/// <summary>
		/// Read after the task finishes by the unconditional continuation, so the wording reflects
		/// the final cancelled state.
		/// </summary>
		public override string CompletionSnack => !Task.IsCanceled
			? "Call History export complete"
			: "Call History export cancelled";

		public override string Description => "Exporting Call History: ";

		public List<IECallHistoryItem> Calls
		{
			get => _calls;
			private set
			{
				if (Equals(_calls, value)) return;
				_calls = value;
				OnPropertyChanged(nameof(Calls));
			}
		}

		public CallHistoryExportType ExportType
		{
			get => _exportType;
			private set
			{
				if (_exportType == value) return;
				_exportType = value;
				OnPropertyChanged(nameof(ExportType));
			}
		}

		public string TargetFilePath
		{
			get => _targetFilePath;
			private set
			{
				if (string.Equals(_targetFilePath, value, StringComparison.Ordinal))
					return;
				_targetFilePath = value;
				OnPropertyChanged(nameof(TargetFilePath));
			}
		}

		public override bool HasFiniteProgress => true;

		/// <summary>
		/// Column order must match GetColumnValues, because both writers pair headers and values by
		/// position.
		/// </summary>
		string[] Headers => new[] { "Contact", "Number", "Date", "Duration", "Call Type", "Unformatted Number", "Location", "Service" };

		public static void ExportCalls(List<IECallHistoryItem> calls, CallHistoryExportType exportType)
		{
			if (RegistrationManager.AssertRegistrationRequired(featureName: "Call History Export"))
				return;

			// A null list and an empty list are both rejected here.
			if ((calls?.Count ?? 0) <= 0)
			{
				Snack.QueueMessage("Cannot export empty selection", false);
				return;
			}

			// The base name has no extension, so this appends one, giving for example "iExplorer -
			// Exported Call History.csv".
			var nameForFile = Path.ChangeExtension("iExplorer - Exported Call History", FileExtension(exportType));

			var dialog = new System.Windows.Forms.SaveFileDialog {
				Title = "Save As",
				Filter = FileDialogFilter(exportType),
				FileName = nameForFile
			};

			if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
				return;

			// delete any file with the same name
			if (!MPUtilities.DeleteFileForOverwriteOrAlert(dialog.FileName))
				return;

			new UserActionExportCallHistory {
				Calls = calls,
				ExportType = exportType,
				TargetFilePath = dialog.FileName
			}.Start();
		}

		/// <summary>
		/// Private, so instances come only from ExportCalls, which sets Calls, ExportType and
		/// TargetFilePath before Start.
		/// </summary>
		private UserActionExportCallHistory() : base(null)
		{
			Task = new Task(ExportCallsAction);

			Task.ContinueWith(t2 => {
				// If any child was cancelled, no alert is shown.
				if (ChildTasks.Any(x => x.Task.IsCanceled))
					return;

				if (ChildTasks.Any(x => x.Task.IsFaulted))
				{
					// display an alert to the user with details about what failed
					var failureReason = "Export completed with the following errors: \r\n\r\n";

					// Takes the first message of each faulted child and separates entries with a
					// blank line.
					var details = ChildTasks.Where(x => x.Task.IsFaulted)
						.Select(x => x.Task.Exception.Messages().First()).Join("\r\n\r\n");

					Alert.Show("Call History Export Complete", failureReason + details);
				}
			}, TaskContinuationOptions.NotOnCanceled);

			// Reveals the file only when the outer task ran to completion, not after a fault or
			// cancellation.
			Task.ContinueWith(t => { MPUtilities.RevealInExplorer(TargetFilePath); }, TaskContinuationOptions.OnlyOnRanToCompletion);

			Task.ContinueWith(t => {
				// In any case, let the user know
				ShowCompletionSnack();
			});
		}

		void ExportCallsAction()
		{
			CancelToken.ThrowIfCancellationRequested();
			ProgressValue = 0;
			// Each writer adds one to ProgressValue per call, so progress reaches this maximum
			// when the last row is written.
			ProgressMax = Calls.Count();

			var task = new IETask(
				action: () => {
					if (ExportType == CallHistoryExportType.Csv)
						ExportToCsv();
					else
						ExportToTxt();
				}, description: $"Saving {Path.GetFileName(TargetFilePath)}");

			// Registering the child before starting it lets the constructor's continuations find
			// it when checking for faults and cancellation.
			ChildTasks.Push(task);
			task.StartAndWait();
			// A second check, so that cancellation requested while the child was writing also ends
			// the outer task as cancelled.
			CancelToken.ThrowIfCancellationRequested();
		}

		private void ExportToCsv()
		{
			using (var exportFile = File.CreateText(TargetFilePath))
			{
				exportFile.WriteLine(IEBackupUtilities.JoinValuesAsCSVRow(Headers));

				foreach (var call in Calls)
				{
					CancelToken.ThrowIfCancellationRequested();

					exportFile.WriteLine(IEBackupUtilities.JoinValuesAsCSVRow(GetColumnValues(call)));
					ProgressValue++;
				}
			}
		}

		private void ExportToTxt()
		{
			IEnumerable<int> widths = Headers.Select(s => s.Length);
			// Starts from header lengths and keeps the per-column maximum over all rows; for
			// example, "Contact" (7) against a 12-character contact gives 12. ToList fixes each
			// pass's result instead of stacking lazy Zips.
			Calls.ForEach(chi => widths = GetColumnValues(chi).Zip(widths, MeasureColumnWidth).ToList());
			// Two spaces of padding separate columns, so a width of 12 becomes 14.
			widths = widths.Select(w => w + 2).ToList();

			using (var exportFile = File.CreateText(TargetFilePath))
			{
				exportFile.WriteLine(string.Join("", Headers.Zip(widths, (h, w) => h.PadRight(w))));

				foreach (var call in Calls)
				{
					CancelToken.ThrowIfCancellationRequested();

					// Null values are padded as empty strings so the columns stay aligned.
					exportFile.WriteLine(string.Join("", GetColumnValues(call).Zip(widths, (v, w) => (v ?? "").PadRight(w))));
					ProgressValue++;
				}
			}
		}

		public string[] GetColumnValues(IECallHistoryItem chi)
		{
			return new[] {
				chi.CHContact,
				chi.Address?.PrettifyPhoneNumber(PhoneNumberFormatPreference.DEFAULT),
				chi.Date?.ToLocalTime().ToString(),
				chi.DurationString,
				chi.CHTypeDescription,
				chi.Address,
				chi.Location,
				chi.Service
			};
		}

		/// <summary>
		/// A null value counts as length zero.
		/// </summary>
		public int MeasureColumnWidth(string newValue, int existingWidth) => Math.Max(newValue?.Length ?? 0, existingWidth);

		public static string FileExtension(CallHistoryExportType exportType)
		{
			switch (exportType)
			{
				case CallHistoryExportType.Txt: return ".txt";
				case CallHistoryExportType.Csv: return ".csv";
			}

			// Any enum value not handled above throws.
			throw new ArgumentOutOfRangeException();
		}

		public static string FileDialogFilter(CallHistoryExportType exportType)
		{
			switch (exportType)
			{
				case CallHistoryExportType.Txt: return "TXT Files|*.txt";
				case CallHistoryExportType.Csv: return "CSV Files|*.csv";
			}

			throw new ArgumentOutOfRangeException();
		}

		public static CallHistoryExportType ExportTypeWithString(string str)
		{
			// Matching ignores case through ToLower; a null string throws before matching.
			switch (str.ToLower())
			{
				case "csv": return CallHistoryExportType.Csv;
				case "txt": return CallHistoryExportType.Txt;
			}

			throw new ArgumentOutOfRangeException();
		}
	}
}
