/*
 * Shows a device's media library root, or one of its playlists, as a track list, and queues
 * exports of the listed tracks to iTunes or to a local folder. Every constructed control is kept
 * in a static list, so the static methods can switch the bottom bar, report progress and show
 * results on each open control. SetCurrentParentFSI sets the shown parent, root and playlist,
 * subscribes to the parent's PropertyChanged and fills the list. Later property changes refresh
 * the list, stats and menus; once the root's children are loaded, a pending iTunes recover or
 * voice memo action may run. Filtering rebuilds the list from the same children.
 */
using System;
using System.Windows;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Windows.Controls.Primitives;
using System.ComponentModel;
using System.Data.SQLite;
using PdfSharp.Pdf;
using iExplorer.Utilities;
using iExplorer.Actions;
using TagLib;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEMediaControl.xaml
    /// </summary>
    public partial class IEMediaControl : IECenterViewAreaUserControl
    {
        /// <summary>
        /// Shared by every control; each constructor adds to it, and the static methods below loop
        /// over it to reach each open view.
        /// </summary>
        static List<IEMediaControl> allInstances = new List<IEMediaControl>();
        
        public static List<IEMediaControl> AllInstances
        {
            get { return allInstances; }
        }

        /// <summary>
        /// Set only by SetCurrentParentFSI, so the members that read it expect that call to have
        /// run. It holds either the media root or a playlist.
        /// </summary>
        IEFileSystemItem currentMediaParent;
        /// <summary>
        /// The device's media root; it is set for a shown playlist too, from the playlist's parent
        /// node.
        /// </summary>
        IEFSIMediaRoot currentMediaRoot;
        /// <summary>
        /// Null while the root itself is shown, which is how the transfer methods tell the two
        /// cases apart.
        /// </summary>
        IEFSIMediaPlaylist currentMediaPlaylist;

        public IEMediaControl(IETabItemControl tic): base(tic)
        {
            InitializeComponent();
            // The details control gets its back-reference before this control joins the shared
            // list.
            iEMediaDetailsControl1.ParentMediaControl = this;
            allInstances.Add(this);
        }

        /// <summary>
        /// Acts on every open control at once. True hides the recover and transfer buttons and
        /// shows the progress bar and cancel button; false restores the buttons.
        /// </summary>
        public static void ToggleMediaControlBottomBarControls(bool iTunesRecoverInProgress)
        {
            foreach (IEMediaControl mc in allInstances)
            {
                
                if (iTunesRecoverInProgress)
                {
                    mc.btn_iTunesRecover.Visibility = System.Windows.Visibility.Hidden;
                    mc.btn_Transfer.Visibility = System.Windows.Visibility.Hidden;
                    mc.pb_iTunesRecover.Visibility = System.Windows.Visibility.Visible;
                    mc.btn_CanceliTunesRecover.Visibility = System.Windows.Visibility.Visible;
                }
                else
                {
                    mc.btn_iTunesRecover.Visibility = System.Windows.Visibility.Visible;
                    mc.btn_Transfer.Visibility = System.Windows.Visibility.Visible;
                    mc.pb_iTunesRecover.Visibility = System.Windows.Visibility.Hidden;
                    mc.btn_CanceliTunesRecover.Visibility = System.Windows.Visibility.Hidden;
                }
                
            }
        }

        /// <summary>
        /// Sets the enabled state of both the details control's menu and this control's own menu
        /// from the list view's selection and the shown parent. For example, two selected tracks
        /// with one OnDeviceOnly enable Preview and both iTunes entries, but not Track Info.
        /// </summary>
        internal void UpdateMenuItemsEnabledStatus()
        {
            bool atLeastOneSelected = (this.iEMediaDetailsControl1.iEFSIMediaTrackListView.SelectedItems.Count) > 0;
            bool exactlyOneSelected = (this.iEMediaDetailsControl1.iEFSIMediaTrackListView.SelectedItems.Count) == 1;
            bool atLeastOneItem = (this.iEMediaDetailsControl1.iEFSIMediaTrackListView.Items.Count) > 0;

            // Sending to iTunes is offered only when at least one selected track has
            // the status OnDeviceOnly; folder export only needs a selection of any kind.
            bool onediPodSelectedTrack = false;
            foreach (IEFSIMediaTrack item in SelectedMediaTracks)
            {
                if (item.Track.status == MPMediaTrackStatus.OnDeviceOnly)
                {
                    onediPodSelectedTrack = true;
                    break;
                }
            }

            // A category playlist can be exported even when empty. Any other playlist needs
            // numberOfTracks above 0. With the root shown, this stays false.
            bool canExportPlaylist = false;

            if (currentMediaPlaylist != null)
            {
                if (currentMediaPlaylist.Playlist.isCategoryPlaylistType) //TV shows/other video/music/home videos/videos/movies/podcasts/audiobooks/music videos
                {
                    canExportPlaylist = true;
                }
                else
                {
                    canExportPlaylist = currentMediaPlaylist.Playlist.numberOfTracks > 0;
                }                    
            }

            this.iEMediaDetailsControl1.mi_Preview.IsEnabled = atLeastOneSelected;
            this.iEMediaDetailsControl1.mi_TrackInfo.IsEnabled = exactlyOneSelected;
            this.iEMediaDetailsControl1.mi_SelectAll.IsEnabled = atLeastOneItem;

            //export items to iTunes options
            this.iEMediaDetailsControl1.mi_ExportToITunes.IsEnabled = onediPodSelectedTrack;
            this.mi_TransferSelectedToiTunes.IsEnabled = onediPodSelectedTrack;

            this.iEMediaDetailsControl1.mi_ExportToFolder.IsEnabled = atLeastOneSelected;
            this.mi_TransferSelectedToFolder.IsEnabled = atLeastOneSelected;

            
            // On the media root, the whole-playlist iTunes entries are off whatever
            // canExportPlaylist holds.
            if (currentMediaParent.FSIType == FSItemType.MediaRoot)
            {
                this.iEMediaDetailsControl1.mi_ExportEntirePlaylistToITunes.IsEnabled = false;
                this.mi_TransferEntirePlaylistToiTunes.IsEnabled = false;
            }
            else
            {
                this.iEMediaDetailsControl1.mi_ExportEntirePlaylistToITunes.IsEnabled = canExportPlaylist;
                this.mi_TransferEntirePlaylistToiTunes.IsEnabled = canExportPlaylist;
            }
            
            
            // The same rule applies to the whole-playlist folder entries.
            if (currentMediaParent.FSIType == FSItemType.MediaRoot)
            {
                this.iEMediaDetailsControl1.mi_ExportEntirePlaylistToFolder.IsEnabled = false;
                this.mi_TransferEntirePlaylistToFolder.IsEnabled = false;
            }
            else
            {
                this.iEMediaDetailsControl1.mi_ExportEntirePlaylistToFolder.IsEnabled = canExportPlaylist;
                this.mi_TransferEntirePlaylistToFolder.IsEnabled = canExportPlaylist;
            }
        }

        /// <summary>
        /// Only tracks found among a control's current children raise the iTunesIcon change, so
        /// bound icons refresh. A track shown in two controls is notified once per control.
        /// Contains scans the children each time.
        /// </summary>
        public static void UpdateTrackiTunesStatus(List<IEFSIMediaTrack> FSIs)
        {
            foreach (IEMediaControl mc in allInstances)
            {
                foreach (IEFSIMediaTrack i in FSIs)
                {
                    if (mc.currentMediaParent.Children.Contains(i))
                    {
                        i.NotifyPropertyChanged("iTunesIcon");
                    }
                }
            }
            
        }


        /// <summary>
        /// Each control's progress bar is updated through its own dispatcher, so this can be called
        /// from a worker thread. Invoke waits for the UI thread to finish. For example, done 3 of
        /// total 10 puts the bar at 30%.
        /// </summary>
        public static void UpdateAutoTransferProgress(int done, int total)
        {

            foreach (IEMediaControl mc in allInstances)
            {
                mc.pb_iTunesRecover.Dispatcher.Invoke((Action)(() =>
                {
                    mc.pb_iTunesRecover.Maximum = total;
                    mc.pb_iTunesRecover.Value = done;
                }));
            }
        }

        /// <summary>
        /// Because Invoke is synchronous, each lambda reads idx before the idx++ that follows it.
        /// Only the call for the last control opens the results window, so it opens once. For
        /// example, with 3 controls, lastMediaViewIdx is 2, and only the third call shows it. With
        /// no controls, nothing is shown.
        /// </summary>
        public static void ShowAutoTransferCompleteResults(string deviceName, iTunesRecoverResults transferredCounts)
        {
            int idx = 0;
            int lastMediaViewIdx = allInstances.Count - 1;
            foreach (IEMediaControl mc in allInstances)
            {
                mc.Dispatcher.Invoke((Action)(() =>
                {
                    // This resets the bars of all controls on every pass, not just mc's. Repeating
                    // it does no harm.
                    ToggleMediaControlBottomBarControls(false);
                    IEDeviceDatabaseManager.AutoTransferInProgress = false;
                    if (idx >= lastMediaViewIdx)
                    {
                        IEPostiTunesRecoverWindow iTunesRecoverWindow = new IEPostiTunesRecoverWindow(deviceName, transferredCounts);
                        iTunesRecoverWindow.Show(); 
                    }
                    
                }));
                idx++;
            }
            
            
        }
        public IEFileSystemItem getCurrentFSI()
        {
            return currentMediaParent;
        }

        /// <summary>
        /// Child count and total size for the bottom label. A null AggregateFileSize counts as 0
        /// bytes. A parent that is neither root nor playlist, or has no children, leaves the label
        /// empty.
        /// </summary>
        void GetBottomBarMediaStats()
        {
            ulong totalFileSize = 0;
            int childrenCount = 0;
            if (currentMediaParent.FSIType == FSItemType.MediaRoot)
            {
                IEFSIMediaRoot root = (IEFSIMediaRoot)currentMediaParent;
                childrenCount = root.Children.Count;
                totalFileSize = (ulong)(root.AggregateFileSize?.Bytes ?? 0);
            }
            else if (currentMediaParent.FSIType == FSItemType.MediaPlaylist)
            {
                IEFSIMediaPlaylist playlist = (IEFSIMediaPlaylist)currentMediaParent;
                childrenCount = playlist.Children.Count;
                totalFileSize = (ulong)(playlist.AggregateFileSize?.Bytes ?? 0);
            }

            if (childrenCount > 0)
            {
                lbl_MediaStats.Content = childrenCount + " item(s), " + MPUtilities.getFileLengthString(totalFileSize) + " total";
            }
            else
            {
                lbl_MediaStats.Content = "";
            }

        }

        /// <summary>
        /// Handles PropertyChanged of the shown parent. A change from its own model rebuilds the
        /// list from all children, which drops any filter text in effect.
        /// </summary>
        void PropertyChangedEventHandler(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (sender == currentMediaParent) //its our model
            {
                this.iEMediaDetailsControl1.iEFSIMediaTrackListView.ItemsSource = currentMediaParent.Children.Reverse().ToList();
                this.iEMediaDetailsControl1.iEFSIMediaTrackListView.Items.Refresh();
                GetBottomBarMediaStats();
                // The root's load status is checked even when a playlist is shown. Per the note in
                // SetCurrentParentFSI, reading the recover flag clears it, so the recover window
                // opens once.
                if (currentMediaRoot._childrenAreLoaded == IEFSIChildrenLoadingStatus.Loaded) //just finished loading
                {
                    if (IEDeviceOverviewControl.iTunesRecoverActionIsPending)
                    {
                        iTunesRecoverAllItems();
                    }
                    else if (IEDeviceOverviewControl.VoiceMemosActionIsPending)
                    {
                        IEFileSystemItem voiceMemosPlaylist = currentMediaRoot.FSIVoiceMemosPlaylist;
                        if (voiceMemosPlaylist != null)
                        {
                            IEMainWindow.ActiveWindow.SelectedFSIDirectory = currentMediaRoot.FSIVoiceMemosPlaylist;
                        }
                        else
                        {
                            // The message box is shown through this control's dispatcher.
                            this.Dispatcher.Invoke((Action)(() =>
                            {
                                MessageBox.Show("No voice memos were found on this device.");
                            }));
                        }
                    }
                    
                }
            }
            // Runs for any sender, refreshing the menus and the preview of the shown parent.
            UpdateMenuItemsEnabledStatus();
            ParentTabItemControl.previewControl.RefreshFileSystemItemPreview(currentMediaParent);
        }

        /// <summary>
        /// A null fsi, or one without children, is ignored. Passing the parent already shown skips
        /// the rebuild but still checks for a pending recover.
        /// </summary>
        public override void SetCurrentParentFSI(IEFileSystemItem fsi)
        {
            if (fsi != null && fsi.Children != null)
            {
                if (currentMediaParent != fsi)
                {
                    if (currentMediaParent != null)
                    {
                        // Unsubscribing first keeps the old parent's changes from rebuilding this
                        // list later.
                        currentMediaParent.PropertyChanged -= new PropertyChangedEventHandler(PropertyChangedEventHandler);
                    }
                    currentMediaParent = fsi;

                    if (currentMediaParent.FSIType == FSItemType.MediaRoot)
                    {
                        currentMediaRoot = (IEFSIMediaRoot) currentMediaParent;
                        currentMediaPlaylist = null;

                        string transferTxt = "Transfer from " + currentMediaRoot.DeviceRootFSI.DisplayName;
                        this.lbl_Transfer.Content = transferTxt;
                        // The width is estimated as 6 units per character plus padding. For
                        // example, a 20-character text gives a label of 133 and a button of 155.
                        this.lbl_Transfer.Width = (transferTxt.Length * 6) + 13; 
                        this.btn_Transfer.Width = (transferTxt.Length * 6) + 35; 

                        this.ParentTabItemControl.SetupSearchBox(true, "Search Media Library");
                    }
                    else if (currentMediaParent.FSIType == FSItemType.MediaPlaylist)
                    {
                        // The cast expects a playlist's parent node to be the media root. It
                        // throws otherwise.
                        currentMediaRoot = (IEFSIMediaRoot)(currentMediaParent.ParentNode);
                        currentMediaPlaylist = (IEFSIMediaPlaylist)currentMediaParent;
                        this.ParentTabItemControl.SetupSearchBox(true, "Search " + currentMediaPlaylist.Playlist.name);
                    }

                    currentMediaParent.PropertyChanged += new PropertyChangedEventHandler(PropertyChangedEventHandler);
                    // The children are a ConcurrentBag, which lists the last added first: reversed, they are in
                    // the library's or the playlist's order; as a list, the columns can sort them.
                    this.iEMediaDetailsControl1.iEFSIMediaTrackListView.ItemsSource = fsi.Children.Reverse().ToList();
                    this.iEMediaDetailsControl1.iEFSIMediaTrackListView.Items.Refresh();
                    UpdateMenuItemsEnabledStatus();
                    GetBottomBarMediaStats();
                }
                // The device overview's Auto Transfer on a library already loaded: no end of a load will come to
                // open the recover window, so it opens now (the flag is read only then, as reading it clears it).
                if (currentMediaRoot?._childrenAreLoaded == IEFSIChildrenLoadingStatus.Loaded && IEDeviceOverviewControl.iTunesRecoverActionIsPending)
                {
                    // BeginInvoke queues the modal recover window, so this method returns before
                    // the dialog opens.
                    Dispatcher.BeginInvoke((Action)iTunesRecoverAllItems);
                }
            }

        }


        /// <summary>
        /// A new list is built on each read, so callers get a snapshot of the selection.
        /// </summary>
        public List<IEFileSystemItem> SelectedFSIs
        {
            get
            {
                List<IEFileSystemItem> derivedFSIs = new List<IEFileSystemItem>();
                foreach (IEFileSystemItem f in this.iEMediaDetailsControl1.iEFSIMediaTrackListView.SelectedItems)
                {
                    derivedFSIs.Add(f);
                }
                return derivedFSIs;
            }
        }

        /// <summary>
        /// The foreach casts each selected item to IEFSIMediaTrack and throws if a non-track is
        /// selected.
        /// </summary>
        public List<IEFSIMediaTrack> SelectedMediaTracks
        {
            get
            {
                List<IEFSIMediaTrack> derivedTracks = new List<IEFSIMediaTrack>();
                foreach (IEFSIMediaTrack f in this.iEMediaDetailsControl1.iEFSIMediaTrackListView.SelectedItems)
                {
                    derivedTracks.Add(f);
                }

                return derivedTracks;
            }
        }

        #region TransferActions

        public void TransferSelectedToiTunes()
        {
            // Passes the current selection with no playlist list.
            IEAction.AddITunesTransferActionsForTracks(false, SelectedFSIs, null);
        }

        /// <summary>
        /// Sends all children of the shown parent. The playlist argument is null for the root,
        /// empty for a category playlist, and holds the one playlist for an ordinary playlist.
        /// </summary>
        public void TransferEntirePlaylistToiTunes()
        {
            List<IEFileSystemItem> playlists = new List<IEFileSystemItem>();
            // Loads the children before they are read below.
            currentMediaParent.LoadChildrenIfNeeded();
            if (currentMediaParent == currentMediaRoot || currentMediaPlaylist == null)
            {
                playlists = null;
            }
            else if (!currentMediaPlaylist.Playlist.isCategoryPlaylistType)
            {
                playlists.Add(currentMediaPlaylist);
            }
            IEAction.AddITunesTransferActionsForTracks(false, currentMediaParent.Children.ToList(), playlists);
            
        }

        /// <summary>
        /// The WinForms folder dialog is modal, and cancelling it queues nothing.
        /// </summary>
        public void TransferSelectedToFolder()
        {
            System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            folderBrowserDialog1.Description = "Select the destination folder for exporting the selected file(s).";
            System.Windows.Forms.DialogResult result = folderBrowserDialog1.ShowDialog();
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                IELocalFSI destination = new IELocalFSI(null, folderBrowserDialog1.SelectedPath, true, false);
                IEAction.AddCopyActionWithSourceArray(this.SelectedFSIs.ToList(), destination);
            }
        }

        /// <summary>
        /// Copies into a new subfolder of the chosen folder. The subfolder is named after the
        /// device's library or the playlist, with invalid characters removed. For example,
        /// C:\Export with playlist "Road Trip" gives C:\Export\Road Trip.
        /// </summary>
        public void TransferEntirePlaylistToFolder()
        {
            System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            folderBrowserDialog1.Description = "Select the destination folder for exporting the entire playlist.";
            System.Windows.Forms.DialogResult result = folderBrowserDialog1.ShowDialog();
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                string path = "";
                if (currentMediaRoot == currentMediaParent)
                {
                    path = Path.Combine(folderBrowserDialog1.SelectedPath, MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(currentMediaParent.DeviceName + " Media Library"));
                }
                else
                {
                    path = Path.Combine(folderBrowserDialog1.SelectedPath, MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(currentMediaPlaylist.Playlist.name));
                }


               
                // The destination folder is created when missing, before it is wrapped as the copy
                // target.
                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                }
                IELocalFSI destination = new IELocalFSI(null, path, true, false);
                currentMediaParent.LoadChildrenIfNeeded();
                IEAction.AddCopyActionWithSourceArray(currentMediaParent.Children.ToList(), destination);
            }
        }

        /// <summary>
        /// Opens the recover window for the whole device root as a modal dialog, whichever parent
        /// is shown.
        /// </summary>
        public void iTunesRecoverAllItems()
        {
            IEiTunesRecoverWindow itrw = new IEiTunesRecoverWindow(currentMediaRoot);
            itrw.ShowDialog();        
        }

        /// <summary>
        /// Matches the device collection against the iTunes library once if not yet done. It then
        /// queues a rating and play count action for each child that exists in iTunes. With a
        /// playlist shown, only its tracks are covered.
        /// </summary>
        public void iTunesRecoverAllRatings()
        {
            if (!currentMediaRoot.DeviceDatabaseManager.MediaCollection.matchedDeviceMediaCollectionWithiTunesLibrary)
            {
                currentMediaRoot.DeviceDatabaseManager.MatchDatabaseItemsToiTunesLibrary();
            }

            // Each child is cast to IEFSIMediaTrack by the foreach.
            foreach (IEFSIMediaTrack trackFSI in currentMediaParent.Children)
            {
                if (trackFSI.Track.existsIniTunes)
                {
                    IEActionSetiTunesRatingAndPlayCount action = new IEActionSetiTunesRatingAndPlayCount(trackFSI);
                    action.QueueAction(false);
                }


            }
        }

        #endregion

        /// <summary>
        /// The menu click handlers below only forward to the public methods above.
        /// </summary>
        private void mi_iTunesRecoverAllItems_Click(object sender, RoutedEventArgs e)
        {
            this.iTunesRecoverAllItems();
        }

        private void mi_iTunesRecoverAllRatings_Click(object sender, RoutedEventArgs e)
        {
            this.iTunesRecoverAllRatings();
        }

        private void mi_TransferSelectedToiTunes_Click(object sender, RoutedEventArgs e)
        {
            this.TransferSelectedToiTunes();
        }

        private void mi_TransferSelectedToFolder_Click(object sender, RoutedEventArgs e)
        {
            this.TransferSelectedToFolder();
        }

        private void mi_TransferEntirePlaylistToiTunes_Click(object sender, RoutedEventArgs e)
        {
            this.TransferEntirePlaylistToiTunes();
        }

        private void mi_TransferEntirePlaylistToFolder_Click(object sender, RoutedEventArgs e)
        {
            this.TransferEntirePlaylistToFolder();
        }

        /// <summary>
        /// Rebuilds the list from the shown parent's children, in the same reversed order as
        /// SetCurrentParentFSI. An empty filter matches every child, because Contains("") is true.
        /// For example, "beat" matches the artist "The Beatles". DisplayName is not null-guarded.
        /// </summary>
        public override void FilterTextChanged(string filterTxt)
        {
            // The filter is case-insensitive because both sides are upper-cased. Every child is
            // cast to IEFSIMediaTrack, so the list is assumed to hold only tracks; a missing value matches nothing.
            filterTxt = filterTxt.ToUpper();
            IEnumerable<IEFileSystemItem> filteredChildren1 =
            from x in currentMediaParent.Children.Reverse()
            where x.DisplayName.ToUpper().Contains(filterTxt) ||
            (x.TypeString ?? "").ToUpper().Contains(filterTxt) ||
                (((IEFSIMediaTrack)x).Artist ?? "").ToUpper().Contains(filterTxt) ||
                (((IEFSIMediaTrack)x).Title ?? "").ToUpper().Contains(filterTxt) ||
                (((IEFSIMediaTrack)x).Genre ?? "").ToUpper().Contains(filterTxt) ||
                (((IEFSIMediaTrack)x).Album ?? "").ToUpper().Contains(filterTxt)
            select x;



            // Listed once, against the current children (a list, so the columns can sort it).
            iEMediaDetailsControl1.iEFSIMediaTrackListView.ItemsSource = filteredChildren1.ToList();

            // Menus are refreshed because the shown items, and so the selection, may have changed.
            UpdateMenuItemsEnabledStatus();

        }

        /// <summary>
        /// Calls IEAction.cancelAll, then restores the bottom bars on every control and clears the
        /// auto transfer flag.
        /// </summary>
        private void btn_CanceliTunesRecover_Click(object sender, RoutedEventArgs e)
        {
            IEAction.cancelAll();
            IEMediaControl.ToggleMediaControlBottomBarControls(false);
            IEDeviceDatabaseManager.AutoTransferInProgress = false;
        }
    }
}
