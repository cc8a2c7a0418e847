/*
 * Shows a backup's call history as a grid of groups and a grid of calls, with commands to export
 * the selected calls, the selected group or every call. When the shared active item changes, the
 * base class sets CurrentParentFSI, and the override here casts it to the call-history root.
 * Setting that root re-announces every property computed from its database, so bindings re-read
 * the lists, counts, captions and empty-state flags. Selection handlers copy the grids' selections
 * into SelectedGroup and SelectedCalls, which refresh the export captions. Search text filters
 * only the groups view, through CollectionViewSource_Filter, and is reapplied by refreshing that
 * view.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;
using iExplorer.Database_Parsing.Backups;
using iExplorer.Database_Parsing.Backups.Call_History;
using iExplorer.Lib;
using iExplorer.Tasks.UserActionTasks.Call_History;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IECallHistoryControl.xaml
    /// </summary>
    public partial class IECallHistoryControl : IECenterViewAreaUserControl, IComponentConnector
    {
        /// <summary>
        /// Backing field for the override; the base class keeps its own private field, so this
        /// property's getter and setter never touch the base field.
        /// </summary>
        private FileSystemItem _currentParentFSI;
        public override FileSystemItem CurrentParentFSI
        {
            get => _currentParentFSI;
            set
            {
                // Setting the same item again raises no notices and does not re-derive
                // CallHistoryFSI.
                if (Equals(_currentParentFSI, value))
                    return;

                _currentParentFSI = value;
                // The derived root is updated before CurrentParentFSI is announced, so its
                // dependents are already current when listeners react to that notice.
                OnCurrentParentFSIChanged();

                OnPropertyChanged(nameof(CurrentParentFSI));
            }
        }

        private IEFSICallHistoryRoot _callHistoryFSI;
        public IEFSICallHistoryRoot CallHistoryFSI
        {
            get => _callHistoryFSI;
            set
            {
                if (Equals(_callHistoryFSI, value))
                    return;

                _callHistoryFSI = value;
                // None of these properties has a backing field; each reads CallHistoryFSI, so any
                // new property computed from the root needs a notice here too.
                OnPropertyChanged(nameof(AllCalls));
                OnPropertyChanged(nameof(CallHistoryGroups));
                OnPropertyChanged(nameof(ExportAllText));
                OnPropertyChanged(nameof(NoCallHistoryAvailable));
                OnPropertyChanged(nameof(DatabaseLoadingFinished));
                OnPropertyChanged(nameof(SelectedCallHistoryIsEmpty));
                OnPropertyChanged(nameof(CallHistoryFSI));
            }
        }

        public override string SearchBoxPlaceholderText => "Search Call History";
        public override bool SearchEnabled => true;

        private string _filterText;
        public override string FilterText
        {
            get => _filterText;
            set
            {
                // Ordinal comparison means a change only in case, such as "ann" to "Ann", still
                // refilters.
                if (string.Equals(_filterText, value, StringComparison.Ordinal))
                    return;

                _filterText = value;
                // The groups view is refreshed before FilterText is announced.
                OnFilterTextChanged();
                OnPropertyChanged(nameof(FilterText));
            }
        }

        private IECallHistoryGroup _selectedGroup;
        public IECallHistoryGroup SelectedGroup
        {
            get => _selectedGroup;
            set
            {
                if (Equals(_selectedGroup, value))
                    return;

                _selectedGroup = value;
                OnPropertyChanged(nameof(ExportGroupText));
                OnPropertyChanged(nameof(SelectedGroup));
            }
        }
        /// <summary>
        /// Rebuilt as a new list on every calls-grid selection change, so the reference check in
        /// the setter lets each change through.
        /// </summary>
        private List<IECallHistoryItem> _selectedCalls;
        public List<IECallHistoryItem> SelectedCalls
        {
            get => _selectedCalls;
            set
            {
                if (Equals(_selectedCalls, value))
                    return;

                _selectedCalls = value;
                OnPropertyChanged(nameof(ExportCallsText));
                OnPropertyChanged(nameof(SelectedCallHistoryIsEmpty));
                OnPropertyChanged(nameof(SelectedCalls));
            }
        }
        public List<IECallHistoryItem> AllCalls => CallHistoryFSI?.CallHistoryDatabase?.CallHistoryItems;
        // The groups list binds here: the root holds its database in a field, which a binding can't read.
        public List<IECallHistoryGroup> CallHistoryGroups => CallHistoryFSI?.CallHistoryDatabase?.CallHistoryGroups;

        /// <summary>
        /// The count is null until the calls grid reports a selection.
        /// </summary>
        public string ExportCallsText => $"Export {"Selected Call".ToQuantityNumericOrNone(SelectedCalls?.Count)}";
        public string ExportGroupText => $"Export Selected Group{SelectedGroup?.CHContact.ToQuotedOrEmpty()}";
        public string ExportAllText => $"Export All {"Call".ToQuantityNumericOrNone(AllCalls?.Count)}";

        public bool DatabaseLoadingFinished => CallHistoryFSI?.CallHistoryDatabase?.DatabaseLoadingFinished == true;
        /// <summary>
        /// Reads as (SelectedCalls?.Count &gt; 0) == false. A null list makes the lifted comparison
        /// false, so the flag is true. Example: loading finished with no selection gives true,
        /// three selected calls give false, and any case before loading finishes gives false.
        /// </summary>
        public bool SelectedCallHistoryIsEmpty => DatabaseLoadingFinished && SelectedCalls?.Count > 0 == false;
        /// <summary>
        /// Same pattern over AllCalls: true only after loading, when the database has a null or
        /// empty call list.
        /// </summary>
        public bool NoCallHistoryAvailable => DatabaseLoadingFinished && AllCalls?.Count > 0 == false;

        public IECallHistoryControl()
        {
            InitializeComponent();

            // Subscribes to a static event in addition to the base class's own subscription, so
            // both handlers run on each children change.
            FileSystemItem.ActiveFSIChildrenChanged += FileSystemItem_ActiveFSIChildrenChanged1;
        }

        private void FileSystemItem_ActiveFSIChildrenChanged1(object sender, EventArgs e)
        {
            // The load that parses the database ends here: the lists read from it are read again.
            OnPropertyChanged(nameof(CallHistoryGroups));
            OnPropertyChanged(nameof(AllCalls));
            OnPropertyChanged(nameof(ExportAllText));
            OnPropertyChanged(nameof(SelectedCallHistoryIsEmpty));
            OnPropertyChanged(nameof(NoCallHistoryAvailable));
        }

        public override void OnCurrentParentFSIChanged()
        {
            // Any active item that is not a call-history root yields null, which clears the lists
            // and makes the flags false.
            CallHistoryFSI = CurrentParentFSI as IEFSICallHistoryRoot;
        }

        public override void OnFilterTextChanged()
        {
            // dgGroups is null while the base constructor runs, so ?. guards that case as well as
            // a missing view.
            CollectionViewSource.GetDefaultView(dgGroups?.ItemsSource)?.Refresh();
        }
        private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
            // A blank or whitespace-only filter accepts everything. With text present, only groups
            // whose MatchesFilterText returns true pass, and any other item type is rejected.
            e.Accepted = string.IsNullOrWhiteSpace(FilterText) ||
                         (e.Item is IECallHistoryGroup i &&
                          i.MatchesFilterText(FilterText));
        }

        private void dgGroups_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Null when the selection is cleared or the selected item is not a group.
            SelectedGroup = dgGroups.SelectedItem as IECallHistoryGroup;
        }
        private void dgCalls_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            SelectedCalls = dgCalls.SelectedItems.Cast<IECallHistoryItem>().ToList();
        }

        private void ExportSelectedCalls_Click(object sender, RoutedEventArgs e)
        {
            // The export format comes from the clicked menu item's Tag string, so several menu
            // items can share this handler.
            UserActionExportCallHistory.ExportCalls(SelectedCalls, UserActionExportCallHistory.ExportTypeWithString((sender as MenuItem)?.Tag as string));
        }
        private void ExportSelectedGroup_Click(object sender, RoutedEventArgs e)
        {
            // Exports the selected group's child calls; with no group selected the call list
            // passed is null.
            UserActionExportCallHistory.ExportCalls(SelectedGroup?.Children, UserActionExportCallHistory.ExportTypeWithString((sender as MenuItem)?.Tag as string));
        }
        private void ExportAll_Click(object sender, RoutedEventArgs e)
        {
            UserActionExportCallHistory.ExportCalls(AllCalls, UserActionExportCallHistory.ExportTypeWithString((sender as MenuItem)?.Tag as string));
        }
    }
}
