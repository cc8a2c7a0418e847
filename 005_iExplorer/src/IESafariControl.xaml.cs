/*
 * Shows the Safari bookmarks of the selected device item and exports them. A new CurrentParentFSI
 * is cast to a Safari root, and that sets SafariFSI; once the root's database has loaded, the
 * Export All caption is refreshed. Selecting a node in the bookmarks tree sets SelectedFolder,
 * which points the shared Filter at that folder's recursive children; ItemPassesFilter then
 * matches each child against the search text. The export handlers pass lists built from
 * SelectedFolder, AllItems or the top-level bookmarks to UserActionExportSafari, and links open
 * only when they use http or https.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Navigation;
using System.Windows.Controls;
using System.ComponentModel;

using iExplorer.Utilities.Alert;
using iExplorer.Tasks.UserActionTasks.Safari;
using iExplorer.Lib;
using iExplorer.Utilities;
using iExplorer.Database_Parsing.Backups.Safari;


namespace iExplorer
{
    public partial class IESafariControl : IECenterViewAreaUserControl
    {
        // -----------------------------------------------------------------------
        //                        <Currently Selected FSI>
        // -----------------------------------------------------------------------
        FileSystemItem currentParentFSIBacker;
        public override FileSystemItem CurrentParentFSI
        {
            get { return this.currentParentFSIBacker; }
            set
            {
                // The guard keeps an unchanged value from raising notifications again. It also
                // stops OnCurrentParentFSIChanged from adding another load continuation for the
                // same root.
                if (Equals(this.currentParentFSIBacker, value))
                    return;

                this.currentParentFSIBacker = value;
                // The dependent SafariFSI is updated before this property's own change is
                // announced, so listeners already see the matching root.
                this.OnCurrentParentFSIChanged();

                this.OnPropertyChanged();
            }
        }
        // -----------------------------------------------------------------------
        //                         </Currently Selected FSI>
        // -----------------------------------------------------------------------



        // -----------------------------------------------------------------------
        //                       <Packed Special FSI View>
        // -----------------------------------------------------------------------

        // Observable backer:
        private IEFSISafariRoot safariFSIBacker;
        // Observable que
        public IEFSISafariRoot SafariFSI
        {
            get { return this.safariFSIBacker; }
            set
            {
                if (Equals(this.safariFSIBacker, value))
                    return;

                this.safariFSIBacker = value;

                // AllItems and ExportAllText are computed and have no setters, so they are
                // announced here to make listeners read them again from the new root.
                this.OnPropertyChanged(nameof(AllItems));
                this.OnPropertyChanged(nameof(ExportAllText));
                this.OnPropertyChanged();
            }
        }
        // -----------------------------------------------------------------------
        //                       </Packed Special FSI View>
        // -----------------------------------------------------------------------



        // -----------------------------------------------------------------------
        //                          <Filtering & Searching>
        // -----------------------------------------------------------------------

        public override string SearchBoxPlaceholderText { get; } =

            "Search Safari";

        public override bool SearchEnabled { get; } = true;

        // -----------------------------------------------------------------------
        //                          </Filtering & Searching>
        // -----------------------------------------------------------------------



        // -----------------------------------------------------------------------
        //                            <Bookmarks View>
        // -----------------------------------------------------------------------

        private IESafariBookmarkObject selectedFolderBacker;

        public IESafariBookmarkObject SelectedFolder
        {
            get { return this.selectedFolderBacker; }
            set
            {
                if (Equals(this.selectedFolderBacker, value))
                    return;

                this.selectedFolderBacker = value;
                // The selected caption depends only on SelectedFolder, so it is raised here and
                // nowhere else.
                this.OnPropertyChanged(nameof(ExportSelectedText));

                // The filter's item source is switched before the SelectedFolder notification goes
                // out.
                this.OnSelectedFolderChanged();

                this.OnPropertyChanged();
            }
        }

        /// <summary>
        /// Flattens the whole bookmark tree on every read, and is empty while SafariFSI is null.
        /// ExportAllText and ExportAll_Click each rebuild it.
        /// </summary>
        public List<IESafariBookmarkObject> AllItems =>

            SafariFSI?.SafariDatabase.Bookmarks.SelectMany(
                b =>

                b.ChildBookmarksRecursive).ToList() ?? new List<IESafariBookmarkObject>();

        #region Export Text

        /// <summary>
        /// With no folder selected, the null-conditional chain yields null and the concatenation
        /// adds nothing, so the caption is just "Export Selected Folder".
        /// </summary>
        public string ExportSelectedText => 

            "Export Selected Folder" + SelectedFolder?.DisplayName.ToQuotedOrEmpty();

        /// <summary>
        /// Each read rebuilds AllItems to count it, so the count is 0 until SafariFSI is set and
        /// its bookmarks are available.
        /// </summary>
        public string ExportAllText => 

            "Export All " + "Items".ToQuantityNumericOrNone(this.AllItems.Count);

        #endregion

        // -----------------------------------------------------------------------
        //                            </Bookmarks View>
        // -----------------------------------------------------------------------
    }


    public partial class IESafariControl : IECenterViewAreaUserControl
    {
        // -----------------------------------------------------------------------
        //                          <Initialization>
        // -----------------------------------------------------------------------

        public IESafariControl()
        {
            // Filtering
            this.Filter = new ItemFilter(

                this.ItemPassesFilter,

                this.SelectedFolder?.ChildBookmarksRecursive,

                this.FilterIsUnfilteredDel);

            // The filter is built before the XAML components with SelectedFolder still null, so
            // its item source starts as null until a folder is selected.
            this.InitializeComponent();
        }

        // -----------------------------------------------------------------------
        //                           </Initialization>
        // -----------------------------------------------------------------------


        // -----------------------------------------------------------------------
        //                    <Code Behind For Setters/Getters>
        // -----------------------------------------------------------------------

        #region Overrides

        public override void OnCurrentParentFSIChanged()
        {
            // When the new parent is not a Safari root, the cast gives null, which clears
            // SafariFSI, and the null-conditional skips the continuation. A plain ContinueWith
            // runs after the load finishes in any state, faulted or cancelled included.
            this.SafariFSI = this.CurrentParentFSI as IEFSISafariRoot;
            // The Export All caption counts the items once the database's load ends.
            this.SafariFSI?.SafariDatabase.LoadDatabaseTask.Task.ContinueWith(t => this.OnPropertyChanged(nameof(ExportAllText)));
        }

        #endregion

        #region Views

        private void OnSelectedFolderChanged()
        {
            // Clearing the selection sets the filter's items to null, not to an empty list.
            this.Filter.Items = this.SelectedFolder?.ChildBookmarksRecursive;
        }

        #endregion

        // -----------------------------------------------------------------------
        //                    </Code Behind For Setters/Getters>
        // -----------------------------------------------------------------------



        // -----------------------------------------------------------------------
        //                               <Events>
        // -----------------------------------------------------------------------

        #region Export Bookmarks

        private void ExportSelected_Click(object sender, RoutedEventArgs e)
        {
            // The Tag set in XAML, "CSV" or "TXT", picks the export format. The handler expects
            // its sender to be a MenuItem.
            UserActionExportSafari.ExportHistory(this.SelectedFolder?.ChildBookmarksRecursive.ToList(),

                UserActionExportSafari.ExportTypeWithString((sender as MenuItem).Tag as string));
        }

        private void ExportAll_Click(object sender, RoutedEventArgs e)
        {
            // This exports the flattened tree of every top-level node. Unlike
            // ExportBookmarks_Click, it does not leave out the History node.
            UserActionExportSafari.ExportHistory(this.AllItems,

                UserActionExportSafari.ExportTypeWithString((sender as MenuItem).Tag as string));
        }

        /// <summary>
        /// The top-level nodes are passed as they are, not flattened, so the exporter gets the tree
        /// roots.
        /// </summary>
        private void ExportBookmarks_Click(object sender, RoutedEventArgs e)
        {
            // The reader's History node (history entries, which have no bookmark URL) is not a bookmark folder.
            UserActionExportSafari.ExportBookmarks(this.SafariFSI.SafariDatabase.Bookmarks.Where(b => b.Name != "History").ToList());
        }

        #endregion

        #region Hyperlinks

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // A missing URI, a relative one, or any scheme other than http and https (mailto or
            // file, for example) is rejected before anything is launched.
            if (e.Uri == null || !e.Uri.IsAbsoluteUri ||
                (e.Uri.Scheme != Uri.UriSchemeHttp && e.Uri.Scheme != Uri.UriSchemeHttps))
            {
                // Marking the event handled stops the rejected navigation from going on to other
                // handlers. The alert is not awaited.
                e.Handled = true;
                Alert.ShowAsync("Error Navigating to URL", "Only http and https links can be opened.");
                return;
            }

            try
            {
                // The absolute URI is handed to Process.Start as the thing to open, so the
                // operating system picks the program for it.
                var psi = new ProcessStartInfo(e.Uri.AbsoluteUri);
                Process.Start(psi);
                // The event is marked handled only after the launch succeeds.
                e.Handled = true;
            }
            catch (Exception ex)
            {
                // On failure the exception message is shown and e.Handled is left unset.
                Alert.ShowAsync("Error Navigating to URL", ex.Message);
            }
        }

        #endregion

        #region Tree View

        private void bookmarksTreeView_SelectionChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // Any selection that is not a bookmark object becomes null, which clears
            // SelectedFolder and with it the filter's item source.
            this.SelectedFolder = this.bookmarksTreeView.SelectedItem as IESafariBookmarkObject;
        }

        #endregion

        // -----------------------------------------------------------------------
        //                               </Events>
        // -----------------------------------------------------------------------
    }


    public partial class IESafariControl : IECenterViewAreaUserControl
    {    
        // -----------------------------------------------------------------------
        //                         <Filtering & Searching>
        // -----------------------------------------------------------------------

        public override bool ItemPassesFilter(object item)
        {
            // Non-bookmark items and null items give a null result, and comparing with true turns
            // that into false.
            return (item as IESafariBookmarkObject)?.MatchesFilterText(this.FilterText) == true;
        }

        // -----------------------------------------------------------------------
        //                        </Filtering & Searching>
        // -----------------------------------------------------------------------
    }
}
