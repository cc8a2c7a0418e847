/*
 * A WPF view that lists the voice memos of a backup in a data grid, with search filtering, a
 * preview of the selection, drag-out and export. Assigning CurrentParentFSI resolves the voice
 * memos root, and the root's setter raises change notifications for all the computed properties
 * that depend on it. Grid selection feeds SelectedVoiceMemos and the preview pane. FilterText
 * refreshes the grid's default collection view, whose Filter handler reads FilterText again. The
 * export buttons check registration and then start a UserActionCopy. A separate helper copies
 * cached audio files into a chosen folder on a background task.
 */
using iExplorer.File_System_Item.Backups.Voice_Memos;
using iExplorer.Tasks;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;
using PGK.Extensions.Collections;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using Humanizer;
using System.Threading.Tasks;
using System.IO;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using SelectionChangedEventArgs = System.Windows.Controls.SelectionChangedEventArgs;
using KeyEventArgs = System.Windows.Input.KeyEventArgs;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;
using DataGrid = System.Windows.Controls.DataGrid;
using File = System.IO.File;
using Directory = System.IO.Directory;
using Path = System.IO.Path;

namespace iExplorer
{
	public partial class VoiceMemosControl : IECenterViewAreaUserControl
	{
		#region variables
		FileSystemItem _currentParentFSI;
		string _filterText;
		IEFSIVoiceMemosRoot _voiceMemosRootFSI;
		/// <summary>
		/// This stays null until the grid first raises SelectionChanged, and drag handling does
		/// nothing while it is null.
		/// </summary>
		List<IEFSIVoiceMemoItem> _selectedVoiceMemos;

		public string filePath;
		/// <summary>
		/// This holds the grid-relative position of the last mouse press.
		/// </summary>
		Point startPoint;
		#endregion

		public VoiceMemosControl()
		{
			InitializeComponent();
			// This is a static event, so a change to the active item's children anywhere refreshes
			// this view's list, count strings and empty-state flag.
			FileSystemItem.ActiveFSIChildrenChanged += FileSystemItem_ActiveFSIChildrenChanged1;
		}

		#region properties
		public override FileSystemItem CurrentParentFSI
		{
			get => _currentParentFSI;
			set
			{
				// Assigning the same item again skips re-resolving the root and raising any
				// notifications.
				if (Equals(_currentParentFSI, value))
					return;

				_currentParentFSI = value;
				// The root is resolved before this notification is raised, so listeners already
				// see the new VoiceMemosRootFSI.
				OnCurrentParentFSIChanged();
				OnPropertyChanged(nameof(CurrentParentFSI));
			}
		}

		public override string FilterText
		{
			get => _filterText;
			set
			{
				// The comparison is ordinal, so changing only the letter case still counts as a
				// change and re-runs the filter.
				if (string.Equals(_filterText, value, StringComparison.Ordinal))
					return;

				_filterText = value;
				OnFilterTextChanged();
				OnPropertyChanged(nameof(FilterText));
			}
		}

		public IEFSIVoiceMemosRoot VoiceMemosRootFSI
		{
			get => _voiceMemosRootFSI;
			set
			{
				if (Equals(_voiceMemosRootFSI, value))
					return;

				_voiceMemosRootFSI = value;
				// None of these computed properties has its own backing field, so each one is
				// notified here whenever the root changes.
				OnPropertyChanged(nameof(VoiceMemos));
				OnPropertyChanged(nameof(NoVoiceMemosFound));
				OnPropertyChanged(nameof(miExportAllText));
				OnPropertyChanged(nameof(DatabaseLoadingFinished));
				OnPropertyChanged(nameof(VoiceMemosRootFSI));
			}
		}

		/// <summary>
		/// This is null when there is no root.
		/// </summary>
		public List<IEFSIVoiceMemoItem> VoiceMemos => VoiceMemosRootFSI?.Database.VoiceMemos;

		public List<IEFSIVoiceMemoItem> SelectedVoiceMemos
		{
			get => _selectedVoiceMemos;
			set
			{
				if (Equals(_selectedVoiceMemos, value))
					return;

				_selectedVoiceMemos = value;
				OnPropertyChanged(nameof(miExportSelectedText));
				OnPropertyChanged(nameof(SelectedVoiceMemos));
			}
		}

		public override string SearchBoxPlaceholderText => "Search Voice Memos";

		public override bool SearchEnabled => true;

		/// <summary>
		/// Comparing with == true turns a missing root or database (null) into false.
		/// </summary>
		public bool DatabaseLoadingFinished => VoiceMemosRootFSI?.Database?.DatabaseLoadingFinished == true;

		/// <summary>
		/// When loading has finished, a null list or zero memos gives true and three memos give
		/// false. While loading, the result is always false, so the empty state never shows before
		/// the data arrives.
		/// </summary>
		public bool NoVoiceMemosFound => DatabaseLoadingFinished ? VoiceMemos?.Count > 0 != true : false;
		#endregion

		#region IESearchBox
		void FileSystemItem_ActiveFSIChildrenChanged1(object sender, EventArgs e)
		{
			OnPropertyChanged(nameof(VoiceMemos));
			OnPropertyChanged(nameof(miExportAllText));
			OnPropertyChanged(nameof(CountAndDurationString));
			OnPropertyChanged(nameof(NoVoiceMemosFound));
		}

		public override void OnCurrentParentFSIChanged()
		{
			// The 'as' cast gives null when the parent is any other kind of item, which clears the
			// list.
			VoiceMemosRootFSI = CurrentParentFSI as IEFSIVoiceMemosRoot;
		}
		#endregion

		#region export
		private string GetUserSelectedExportDirectory()
		{
			FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
			folderBrowserDialog.Description = "Select target folder to export file(s) to.";
			if (folderBrowserDialog.ShowDialog() == DialogResult.OK)
			{
				return folderBrowserDialog.SelectedPath;
			}
			else
			{
				// Returns null when the user cancels the dialog.
				return null;
			}
		}

		/// <summary>
		/// Copies the files on a thread-pool task and shows the result through a continuation on
		/// the calling synchronization context, so it must be called from the UI thread. The first
		/// failing copy ends the loop, and files copied before it stay in place.
		/// </summary>
		private void ExportVoiceMemoList(List<IEFSIVoiceMemoItem> vmList, string targetDir)
		{
			Task<Tuple<string, string>>.Factory.StartNew(() =>
			{
				string exportedFile = null;
				string succeeded = "";

				Directory.CreateDirectory(targetDir);

				foreach (IEFSIVoiceMemoItem voiceMemo in vmList)
				{
					// The audio comes from the backup's local cache, found by the memo's domain
					// and path.
					string cachedAudioPath = VoiceMemosRootFSI.BackupRootFSI.GetCachedBackupFile(voiceMemo.Locator.Domain, voiceMemo.Locator.Path);

					// For example, the title "10:30 Meeting/Notes" becomes "10.30 Meeting-Notes"
					// before invalid characters are stripped and ".m4a" is appended.
					exportedFile = MPUtilities.RemoveInvalidFilenameChars(voiceMemo.ExportTitle.Replace(":", ".").Replace("/", "-")) + ".m4a";

					if (exportedFile.Length == 0)
					{
						exportedFile = "Recording";
					}

					string destPath = Path.Combine(targetDir, exportedFile);
					destPath = MPUtilities.IncrementFilePathIfNeeded(destPath);
					// File.Copy is called without an overwrite flag, so it throws if the resulting
					// path already exists.
					File.Copy(cachedAudioPath, destPath);

					// The result collects the exported names one per line, next to the last file
					// name.
					succeeded += MPUtilities.GetFileNameFromFullPath(destPath) + "\n";
				}

				return Tuple.Create(succeeded, exportedFile);
			})
			.ContinueWith((task) =>
			{
				// The continuation runs whether the task faulted or not; DisplayExportResult tells
				// the two apart.
				DisplayExportResult(task, targetDir);
			},
			TaskScheduler.FromCurrentSynchronizationContext());
		}

		private void DisplayExportResult(Task<Tuple<string, string>> task, string targetDir)
		{
			// Any exception from the copy loop ends up here; the alert shows a generic message
			// without details.
			if (task.Exception != null)
			{
				Alert.Show("Voice Memo Export Error", "An error occurred while exporting.");
			}
			else
			{
				Snack.QueueMessage("Voice memo export complete");
				MPUtilities.OpenInWindowsExplorer(targetDir);
			}
		}
		#endregion

		#region IEMPDataGrid drag
		void voiceMemosDataGrid_PreviewMouseButtonDown(object sender, MouseButtonEventArgs e)
		{
			GetFSIAtPoint(voiceMemosDataGrid, e.GetPosition(voiceMemosDataGrid));

			// handling multiselect drag: check to see if the row you're clicking on is already selected or not.
			startPoint = e.GetPosition(voiceMemosDataGrid);

			// The drag helper records the press so that a later mouse move can start a drag.
			IEDragHelper.Handle_PreviewMouseButtomDown(voiceMemosDataGrid, e);

			// Walks up the visual tree from the clicked element to the row that contains it.
			DependencyObject obj = (DependencyObject)e.OriginalSource;
			while (obj != null && !(obj is DataGridRow))
			{
				obj = VisualTreeHelper.GetParent(obj);
			}

			if (obj is DataGridRow && voiceMemosDataGrid.SelectedItems.Contains(((DataGridRow)obj).Item))
			{
				// Marking the press as handled on an already-selected row stops the grid from
				// collapsing a multi-selection to that row, so a drag can carry every selected
				// memo.
				e.Handled = true;
			}
		}

		/// <summary>
		/// Hit-tests the point, walks up to the enclosing DataGridRow and returns its DataContext
		/// if it is a voice memo item, otherwise null.
		/// </summary>
		FileSystemItem GetFSIAtPoint(DataGrid lv, Point p)
		{
			IEFSIVoiceMemoItem fsi = null;
			HitTestResult hitTestResults = VisualTreeHelper.HitTest(lv, p);
			if (hitTestResults != null)
			{
				if (hitTestResults.VisualHit is DependencyObject obj)
				{
					while (obj != null && obj.GetType() != typeof(DataGridRow))
					{
						obj = VisualTreeHelper.GetParent(obj);
					}

					if (obj is DataGridRow mplvi)
						fsi = mplvi.DataContext as IEFSIVoiceMemoItem;
				}
			}

			FileSystemItem x = null;
			if (fsi != null)
				x = fsi;

			return x;
		}

		void voiceMemosDataGrid_PreviewMouseMove(object sender, MouseEventArgs e)
		{
			if (e.LeftButton == MouseButtonState.Pressed)
			{
				var selectedFSIs = SelectedVoiceMemos;

				if (selectedFSIs == null)
					return;

				// if we clicked on a fsi that isn't in our current selection replace the selection.
				var mousePosition = e.GetPosition(voiceMemosDataGrid);
				var elementAtMousePosition = GetFSIAtPoint(voiceMemosDataGrid, mousePosition);
				// A pointer over an unselected row, or over empty space (null), replaces the
				// selection with that item. Setting SelectedItem raises SelectionChanged, which
				// rebuilds SelectedVoiceMemos before it is read again.
				if (!selectedFSIs.Contains(elementAtMousePosition))
				{
					var label = elementAtMousePosition?.DisplayName;
					voiceMemosDataGrid.SelectedItem = elementAtMousePosition;

					var currentSelection = SelectedVoiceMemos;
					// When the app is unregistered, GetRange keeps at most the first item: three
					// selected give one, and zero give an empty list.
					selectedFSIs = RegistrationManager.AppIsRegistered ? currentSelection : currentSelection.GetRange(0, Math.Min(1, currentSelection.Count));
				}

				IEDragHelper.Handle_OnMouseMove(selectedFSIs.Cast<FileSystemItem>(), voiceMemosDataGrid, e);
			}

			base.OnPreviewMouseMove(e);
		}

		void voiceMemosDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			SelectedVoiceMemos = voiceMemosDataGrid.SelectedItems.Cast<IEFSIVoiceMemoItem>().ToList();
			// The preview shows the first selected memo, or is cleared (null) when nothing is
			// selected.
			MainTabControl.SharedInstance.PreviewControl.ActiveFSI = SelectedVoiceMemos.FirstOrDefault();
		}
		#endregion

		#region Strings
		public string miExportAllText => "Export All " + Ext.ToQuantityNumericOrNone("Voice Memo", VoiceMemos?.Count) + "...";

		public string miExportSelectedText => "Export " + Ext.ToQuantityNumericOrNone("Selected Voice Memo", SelectedVoiceMemos?.Count) + "...";
		#endregion

		#region filter
		public override void OnFilterTextChanged()
		{
			// Refresh re-runs CollectionViewSource_Filter for every item in the grid's source.
			CollectionViewSource.GetDefaultView(voiceMemosDataGrid?.ItemsSource)?.Refresh();

			// The count string reads the grid's filtered Items, so it must be notified after the
			// refresh.
			OnPropertyChanged(nameof(CountAndDurationString));
		}

		void CollectionViewSource_Filter(object sender, FilterEventArgs e)
		{
			// A blank or whitespace filter accepts everything; with a filter set, items that are
			// not voice memos are rejected.
			e.Accepted = string.IsNullOrWhiteSpace(FilterText) || (e.Item is IEFSIVoiceMemoItem x ? x.MatchesFilterText(FilterText) : false);
		}

		public string CountAndDurationString
		{
			get
			{
				// The grid's Items reflect the filtered view, so the count and duration cover only
				// the memos that are visible.
				var items = voiceMemosDataGrid?.Items.Cast<IEFSIVoiceMemoItem>().ToList();

				var numVoiceMemos = items?.Count ?? 0;
				if (numVoiceMemos == 0)
					return null;

				// Memos without a duration count as zero ticks; for example, 1:30 plus 2:00 plus
				// none gives 3:30.
				TimeSpan totalDuration = new TimeSpan(items.Sum(x => x.Duration == null ? 0 : x.Duration.Value.Ticks));

				// Humanizer's numeric quantity gives text such as "3 voice memos".
				return $"{"voice memo".ToQuantity(items.Count, ShowQuantityAs.Numeric)}, {totalDuration.Prettify()}";
			}
		}
		#endregion

		#region button click handlers
		private void btn_ExportSelected_Click(object sender, RoutedEventArgs e)
		{
			// A true result from the registration check stops the export.
			if (RegistrationManager.AssertRegistrationRequired(false, "Voice Memo Export"))
				return;

			if (SelectedVoiceMemos?.Count == 1)
			{
				// A single memo is passed as the item itself, without a task name or file-exists
				// behavior.
				new UserActionCopy(SelectedVoiceMemos.FirstOrDefault(), null, null, null, null).Start();
				return;
			}

			else new UserActionCopy(null, ListExtensions.Cast<FileSystemItem>(SelectedVoiceMemos), null, null, "Voice Memo Export") { FileExistsAction = FileExistsBehavior.increment }.Start();
		}

		private void btn_ExportAll_Click(object sender, RoutedEventArgs e)
		{
			if (RegistrationManager.AssertRegistrationRequired(false, "Voice Memo Export"))
				return;

			// This exports the full list from the database, not just the memos that pass the
			// filter.
			new UserActionCopy(null, ListExtensions.Cast<FileSystemItem>(VoiceMemos), null, null, "Voice Memo Export") { FileExistsAction = FileExistsBehavior.increment }.Start();
		}
		#endregion
	}
}
