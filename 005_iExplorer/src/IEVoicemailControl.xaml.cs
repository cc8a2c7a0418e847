/*
 * Shows a voicemail list for a backup and handles export, drag and filtering. Setting
 * CurrentParentFSI to a voicemail root updates VoicemailRootFSI, which raises change notifications
 * for every property derived from its database, such as Voicemails, the menu texts and the empty
 * and loading flags. The grid's collection view calls CollectionViewSource_Filter, which uses
 * FilterText and ShowDeletedVoicemails; a filter change refreshes the view and the
 * count-and-duration summary. Grid selection fills SelectedVoicemails and sets the preview's
 * active item. Export and drag both pass through the registration check before handing items to
 * UserActionCopy or IEDragHelper.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using Humanizer;
using Humanizer.Bytes;
using iExplorer.Tasks;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEVoicemailControl.xaml
    /// </summary>
    public partial class IEVoicemailControl : IECenterViewAreaUserControl
    {
        private FileSystemItem currentParentFSI;
        private string filterText;
        private IEFSIVoicemailRoot voicemailRootFSI;
        private List<IEFSIVoicemailItem> selectedVoicemails;
        public string filePath;

        public override FileSystemItem CurrentParentFSI
        {
            get { return currentParentFSI; }
            set
            {
                // The equality guard stops OnCurrentParentFSIChanged and the notifications from
                // running again when the same item is assigned.
                if (object.Equals(currentParentFSI, value)) return;
                currentParentFSI = value;
                // Runs before OnPropertyChanged, so VoicemailRootFSI is already updated when
                // listeners hear about the new parent.
                OnCurrentParentFSIChanged();
                OnPropertyChanged();
            }
        }

        public override string FilterText
        {
            get { return filterText;  }
            set
            {
                // Ordinal comparison, so only a real text change triggers a view refresh.
                if (string.Equals(filterText, value, StringComparison.Ordinal)) return;
                filterText = value;
                OnFilterTextChanged();
                OnPropertyChanged();
            }
        }

        public bool ShowDeletedVoicemails
        {
            get { return showDeletedVoicemails;  }
            set
            {
                // Only raises a notification; CollectionViewSource_Filter reads this value on each
                // filtering pass.
                if (showDeletedVoicemails == value) return;
                showDeletedVoicemails = value;
                OnPropertyChanged();
            }
        }

        public IEFSIVoicemailRoot VoicemailRootFSI
        {
            get { return voicemailRootFSI; }
            set
            {
                if (object.Equals(voicemailRootFSI, value)) return;
                voicemailRootFSI = value;
                // Voicemails, NoVoicemailFound, the export-all text and DatabaseLoadingFinished
                // are all computed from the root, so bindings must be told they changed along with
                // it.
                OnPropertyChanged(nameof(Voicemails));
                OnPropertyChanged(nameof(NoVoicemailFound));
                OnPropertyChanged(nameof(miExportAllText));
                OnPropertyChanged(nameof(DatabaseLoadingFinished));
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Null while no voicemail root is set.
        /// </summary>
        public List<IEFSIVoicemailItem> Voicemails {get { return VoicemailRootFSI?.VoicemailDatabase.Voicemails; }}

        public List<IEFSIVoicemailItem> SelectedVoicemails
        {
            get { return selectedVoicemails; }
            set
            {
                if (object.Equals(selectedVoicemails, value)) return;
                selectedVoicemails = value;
                OnPropertyChanged(nameof(miExportSelectedText));
                OnPropertyChanged();
            }
        }

        public override string SearchBoxPlaceholderText { get { return "Search Voicemail"; } }
        public override bool SearchEnabled { get { return true; } }

        /// <summary>
        /// Comparing with == true turns a null result, from a missing root or database, into false.
        /// </summary>
        public bool DatabaseLoadingFinished {get { return VoicemailRootFSI?.VoicemailDatabase?.DatabaseLoadingFinished == true; }}
        /// <summary>
        /// Example: once loading has finished, a Count of 0 gives (0 &gt; 0) = false, so the result
        /// is true. A null list gives null, and null != true, so the result is also true. Before
        /// loading finishes the result is always false.
        /// </summary>
        public bool NoVoicemailFound {get { return DatabaseLoadingFinished? (Voicemails?.Count > 0) != true : false; }}

        public IEVoicemailControl()
        {
            InitializeComponent();

            // Register the event handler to listen for ActiveFSIChildrenChanged events
            FileSystemItem.ActiveFSIChildrenChanged += FileSystemItem_ActiveFSIChildrenChanged1;
        }
        /// <summary>
        /// Deleted voicemails are shown by default.
        /// </summary>
        private bool showDeletedVoicemails = true;

        private void FileSystemItem_ActiveFSIChildrenChanged1(object sender, EventArgs e)
        {
            OnPropertyChanged(nameof(Voicemails));
            OnPropertyChanged(nameof(miExportAllText));
            OnPropertyChanged(nameof(CountAndDurationString));
            OnPropertyChanged(nameof(NoVoicemailFound));
        }

        public override void OnCurrentParentFSIChanged()
        {
            // The as-cast gives null for any other item type, which clears the root and turns the
            // derived properties null or false.
            VoicemailRootFSI = CurrentParentFSI as IEFSIVoicemailRoot;
        }


        private void OnSelectedVoicemailChanged() { }

        private string GetUserSelectedExportDirectory()
        {
            System.Windows.Forms.FolderBrowserDialog dlg = new System.Windows.Forms.FolderBrowserDialog
            {
                Description = "Select target folder to export file(s) to."
            };

            // Returns null when the user cancels the dialog.
            if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                return dlg.SelectedPath;

            return null;
        }

        private void ExportVoicemailList(List<IEFSIVoicemailItem> vmList, string targetDir)
        {
            // The copying runs on a worker thread. The continuation is scheduled on the captured
            // UI context so DisplayExportResult can show alerts and open Explorer.
            Task<Tuple<string, string>>.Factory.StartNew(() =>
            {
                string vmFileName = default(string);
                string vmListStr = "";

                Directory.CreateDirectory(targetDir);

                foreach (IEFSIVoicemailItem vm in vmList)
                {
                    // Resolves each voicemail's backup locator to a local cached file, which
                    // becomes the copy source.
                    string sourcePath = VoicemailRootFSI.BackupRootFSI.GetCachedBackupFile(vm.Locator.Domain, vm.Locator.Path);

                    // Colons become dots and slashes become dashes before the invalid-character
                    // removal, so the time and date separators survive as readable characters.
                    vmFileName = MPUtilities.RemoveInvalidFilenameChars((vm.ContactName + " " + vm.DateCreated).Replace(":", ".").Replace("/", "-")) + ".amr";
                    if (vmFileName.Length == 0)
                        vmFileName = "Exported Voicemail";

                    string targetPath = Path.Combine(targetDir, vmFileName);
                    targetPath = MPUtilities.IncrementFilePathIfNeeded(targetPath);

                    // File.Copy without the overwrite flag throws if the target exists. Any
                    // exception faults the task, which DisplayExportResult reports.
                    File.Copy(sourcePath, targetPath);

                    vmListStr += MPUtilities.GetFileNameFromFullPath(targetPath) + "\n";
                }

                // The continuation checks only the task's exception, not this result.
                return Tuple.Create(vmListStr, vmFileName);

            }).ContinueWith(task => DisplayExportResult(task, targetDir), TaskScheduler.FromCurrentSynchronizationContext());
        }

        private void DisplayExportResult(Task<Tuple<string, string>> task, string targetDir)
        {
            // Exception is non-null only when the task faulted; reading it here also marks the
            // exception as observed.
            if (task.Exception != null)
            {
                Alert.Show("Voicemail Export Error", "An error occurred while exporting.");
            }
            else
            {
                Snack.QueueMessage("Voicemail export complete", false);
                MPUtilities.OpenInWindowsExplorer(targetDir);
            }
        }

        private void btn_ExportSelected_Click(object sender, RoutedEventArgs e)
        {
            // A true result means registration is required, so the export is abandoned.
            if (RegistrationManager.AssertRegistrationRequired(false, "Voicemail Export") == true)
                return;

            // A single selection uses the one-item copy. Otherwise the items are nested under a
            // "Voicemail Export" folder and name clashes are resolved by incrementing the name.
            if (SelectedVoicemails?.Count == 1)
            {
                new UserActionCopy(SelectedVoicemails.FirstOrDefault()).Start();
            }
            else
            {
                new UserActionCopy(srcArray: SelectedVoicemails.Cast<FileSystemItem>().ToList(), nestDirectoryName: "Voicemail Export") { FileExistsAction = FileExistsBehavior.increment }.Start();
            }
        }

        private void btn_ExportAll_Click(object sender, RoutedEventArgs e)
        {
            if (RegistrationManager.AssertRegistrationRequired(false, "Voicemail Export") == true)
                return;

            // Set task item group
            new UserActionCopy(srcArray: Voicemails.Cast<FileSystemItem>().ToList(), nestDirectoryName: "Voicemail Export") { FileExistsAction = FileExistsBehavior.increment }.Start();
        }

        Point startPoint;
        private void voicemailsDataGrid_PreviewMouseButtonDown(object sender, MouseButtonEventArgs e)
        {
            GetFSIAtPoint(voicemailsDataGrid, e.GetPosition(voicemailsDataGrid));

            // Save start point
            startPoint = e.GetPosition(voicemailsDataGrid);

            // Passes the press to the drag helper so a drag can begin from this point.
            IEDragHelper.Handle_PreviewMouseButtomDown(voicemailsDataGrid, e);

            //handle showing context menu if multiple already highlighted
            DependencyObject dep = (DependencyObject)e.OriginalSource;

            // Walks up from the clicked element to the row that contains it; dep becomes null if
            // the click is outside any row.
            while ((dep != null) && !(dep is DataGridRow))
            {
                dep = VisualTreeHelper.GetParent(dep);
            }

            // Marking the event handled stops the grid from shrinking an existing multi-row
            // selection to the clicked row, so the whole selection stays in place for a drag or
            // context menu.
            if (dep is DataGridRow && voicemailsDataGrid.SelectedItems.Contains((dep as DataGridRow).Item))
            {
                e.Handled = true;
            }
        }

        private FileSystemItem GetFSIAtPoint(DataGrid lv, Point p)
        {
            IEFSIVoicemailItem clickedItem = null;

            // Hit-tests at the point, then walks up the visual parents until it reaches an element
            // whose exact type is DataGridRow.
            var hitTestResults = VisualTreeHelper.HitTest(lv, p);
            if (hitTestResults != null)
            {
                var testVisualHit = hitTestResults.VisualHit;
                if (testVisualHit != null)
                {
                    DependencyObject dep = testVisualHit;
                    while ((dep != null) && (dep.GetType() != typeof(DataGridRow)))
                    {
                        dep = VisualTreeHelper.GetParent(dep);
                    }

                    if (dep != null)
                        clickedItem = (dep as DataGridRow).DataContext as IEFSIVoicemailItem;
                }
            }

            FileSystemItem fsi = null;

            // Returns null when nothing was hit or the row's data is not a voicemail item.
            if (clickedItem != null)
                fsi = clickedItem;

            return fsi;
        }

        private void voicemailsDataGrid_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            // Get the current mouse position
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // Nothing is dragged until a selection list exists.
                List<IEFSIVoicemailItem> fsiList = SelectedVoicemails;
                if (fsiList == null)
                    return;

                Point mousePos = e.GetPosition(voicemailsDataGrid);

                FileSystemItem fsi = GetFSIAtPoint(voicemailsDataGrid, mousePos);

                // Dragging from a row outside the current selection first selects that row alone.
                // SelectionChanged then rebuilds SelectedVoicemails, which is re-read below.
                if (!fsiList.Contains(fsi))
                {
                    if (fsi != null)
                    {
                        var name = fsi.DisplayName;
                    }

                    voicemailsDataGrid.SelectedItem = fsi;

                    var selectedList = SelectedVoicemails;

                    // check for registration
                    if (!RegistrationManager.AppIsRegistered)
                    {
                        // Unregistered users drag at most one item: GetRange(0, Min(1, count))
                        // returns the first item, or an empty list when the count is 0.
                        fsiList = selectedList.GetRange(0, Math.Min(1, selectedList.Count));
                    }
                    else
                    {
                        fsiList = selectedList;
                    }
                }
                    

                IEDragHelper.Handle_OnMouseMove(fsiList.Cast<FileSystemItem>(), voicemailsDataGrid, e);
            }

            base.OnPreviewMouseMove(e);
        }

        private void voicemailsDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Rebuilt on every selection change. The preview shows the first selected item, or
            // nothing when the selection is empty.
            SelectedVoicemails = voicemailsDataGrid.SelectedItems.Cast<IEFSIVoicemailItem>().ToList();
            MainTabControl.SharedInstance.PreviewControl.ActiveFSI = SelectedVoicemails.FirstOrDefault();
        }
        
        public string miExportAllText { get { return "Export All " + "Voicemail".ToQuantityNumericOrNone(Voicemails?.Count) + "..."; } }
        public string miExportSelectedText { get { return "Export " + "Selected Voicemail".ToQuantityNumericOrNone(SelectedVoicemails?.Count) + "..."; } }
        
        public override void OnFilterTextChanged()
        {
            // Refresh runs the filter again for every item. The null-conditionals cover a grid or
            // items source that does not exist yet.
            CollectionViewSource.GetDefaultView(voicemailsDataGrid?.ItemsSource)?.Refresh();
            OnPropertyChanged(nameof(CountAndDurationString));
        }
        
        private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
            var voicemail = e.Item as IEFSIVoicemailItem;

            // IOS 12 - always hide deleted voicemails unless show deleted is toggled
            if (ShowDeletedVoicemails == false && voicemail.Flags == 75) // 75: 'trash'
            {
                e.Accepted = false;
                return;
            }

            // Blank or whitespace filter text accepts every item; a null item is rejected.
            e.Accepted = string.IsNullOrWhiteSpace(FilterText) || (voicemail?.MatchesFilterText(FilterText) ?? false);
        }
        
        public string CountAndDurationString
        {
            get
            {
                // Returns null before the grid exists and when the view is empty, so no summary is
                // shown.
                if (voicemailsDataGrid == null)
                    return null;

                // Reads the grid's Items, which is the filtered view, so the count and total cover
                // only visible voicemails.
                var itemsSourceAsList = voicemailsDataGrid.Items.Cast<IEFSIVoicemailItem>().ToList();

                if (itemsSourceAsList?.Count <= 0)
                    return null;

                // Durations are added up as ticks; for example, items of 30 s and 45 s give a
                // TimeSpan of 75 s before Prettify formats it.
                return "voicemail".ToQuantity(itemsSourceAsList.Count, ShowQuantityAs.Numeric) + ", " +
                       new TimeSpan(itemsSourceAsList.Sum(x => x.Duration.Ticks)).Prettify();
            }
        }
    }
}
