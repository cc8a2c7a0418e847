/*
 * Shows a transfer summary for a device media root and lets the user pick which playlists to
 * auto-transfer to iTunes. The constructor counts tracks by their existsIniTunes flag and then
 * builds one checkbox per playlist of the kept categories. availablePlaylists and the list view
 * items are filled together, so index i in one matches index i in the other. Every checkbox
 * handler relies on that pairing to copy checkbox state into each playlist's
 * willCopyPlaylistInAutoTransfer flag, which Begin Transfer reads back.
 */
using iExplorer.Actions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEiTunesRecoverWindow.xaml
    /// </summary>
    internal partial class IEiTunesRecoverWindow : Window
    {
        /// <summary>
        /// Media root whose database and navbar children feed the counts and the playlist list; set
        /// once by the constructor.
        /// </summary>
        private IEFSIMediaRoot selectedFSI;
        /// <summary>
        /// Playlists shown as checkboxes, kept in the same order as lv_PlaylistsToTransfer.Items so
        /// that handlers can pair them by index.
        /// </summary>
        private List<IEFSIMediaPlaylist> availablePlaylists;

        public IEiTunesRecoverWindow(IEFSIMediaRoot fsiRoot)
        {
            InitializeComponent();
            selectedFSI = fsiRoot;
            // Needs InitializeComponent and selectedFSI to be set first, because it writes to the
            // labels and reads the root.
            UpdateDynamicWindowDetails();
        }

        private void UpdateDynamicWindowDetails()
        {
            //Header
            int countOfTracksToTransfer = 0;
            int countOfTracksAlreadyIniTunes = 0;
            IEDeviceMediaCollection collection = selectedFSI.DeviceDatabaseManager.MediaCollection;
            // Every track lands in exactly one of the two counts. For example, with 10 tracks of
            // which 3 are already in iTunes, the labels show 7, 3 and 10.
            foreach (MPMediaTrack track in collection.AllMediaTracks){
                if (!track.existsIniTunes)
                    countOfTracksToTransfer++;
                else
                    countOfTracksAlreadyIniTunes++;
            }

            this.Title = "Auto Transfer Items from " + selectedFSI.DeviceName;

            lbl_countOfTracksToTransfer.Content = countOfTracksToTransfer.ToString();
            lbl_countOfTracksAlreadyIniTunes.Content = countOfTracksAlreadyIniTunes.ToString();
            lbl_countOfTotalTracksOnDevice.Content = collection.AllMediaTracks.Count;


            LoadPlaylistOptions();
        }

        private void LoadPlaylistOptions()
        {
            availablePlaylists = new List<IEFSIMediaPlaylist>();
            // Only these four playlist categories are offered; any other navbar child is skipped.
            List<MPMediaPlaylistType> typesToKeep = new List<MPMediaPlaylistType>();
            typesToKeep.Add(MPMediaPlaylistType.User);
            typesToKeep.Add(MPMediaPlaylistType.Smart);
            typesToKeep.Add(MPMediaPlaylistType.MusicVideos);
            typesToKeep.Add(MPMediaPlaylistType.VoiceMemos);
            foreach(IEFSIMediaPlaylist playlist in selectedFSI.NavbarChildren)
            {
                if (typesToKeep.Contains(playlist.Playlist.categoryPlaylistType))
                {
                    availablePlaylists.Add(playlist);
                    CheckBox newCB = new CheckBox();
                    newCB.IsChecked = true;
                    // Each offered playlist starts selected, so its flag is set to match the
                    // checked box.
                    playlist.Playlist.willCopyPlaylistInAutoTransfer = true;
                    newCB.Content = playlist.Playlist.name;
                    // Click is raised by user toggles, not when IsChecked is set from code, so
                    // Check All and Check None update the flags themselves.
                    newCB.Click += CheckedPlaylistsChanged;
                    lv_PlaylistsToTransfer.Items.Add(newCB);
                }   
            }
            // Every box starts checked, so the item count equals the checked count here.
            lbl_countOfPlaylistsToTransfer.Content = this.lv_PlaylistsToTransfer.Items.Count.ToString() + " Playlist(s) to Transfer";
        }

        private void CheckedPlaylistsChanged(object sender, EventArgs e)
        {
            int countOfCheckedPlaylists = 0;
            int i= 0;
            // Walks every box rather than only the sender, recomputing the count and rewriting
            // each flag by position.
            foreach (CheckBox cb in lv_PlaylistsToTransfer.Items)
            {
                if (cb.IsChecked == true)
                {
                    countOfCheckedPlaylists++;
                    availablePlaylists[i].Playlist.willCopyPlaylistInAutoTransfer = true;
                }
                else
                {
                    availablePlaylists[i].Playlist.willCopyPlaylistInAutoTransfer = false;
                }
                i++;
            }
            lbl_countOfPlaylistsToTransfer.Content = countOfCheckedPlaylists.ToString() + " Playlist(s) to Transfer";
        }

        private void btn_CheckAll_Click(object sender, RoutedEventArgs e)
        {
            int i = 0;
            foreach(CheckBox cb in lv_PlaylistsToTransfer.Items)
            {
                cb.IsChecked = true;
                availablePlaylists[i].Playlist.willCopyPlaylistInAutoTransfer = true;
                i++;
            }
            // After checking all boxes, the checked count is simply the number of items.
            lbl_countOfPlaylistsToTransfer.Content = this.lv_PlaylistsToTransfer.Items.Count.ToString() + " Playlist(s) to Transfer";
        }

        private void btn_CheckNone_Click(object sender, RoutedEventArgs e)
        {
            int i = 0;
            foreach (CheckBox cb in lv_PlaylistsToTransfer.Items)
            {
                cb.IsChecked = false;
                availablePlaylists[i].Playlist.willCopyPlaylistInAutoTransfer = false;
                i++;
            }
            lbl_countOfPlaylistsToTransfer.Content = "0 Playlist(s) to Transfer";
        }

        private void btn_Cancel_Click(object sender, RoutedEventArgs e)
        {
            IEMainWindow.ActiveWindow.ieModalDialog1.HideHandlerDialog();
            this.Close();
        }

        private void btn_BeginTransfer_Click(object sender, RoutedEventArgs e)
        {
            // Unregistered users get the registration dialog instead, and nothing is queued.
            if (IERegistrationManager.RegistrationStatus == IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                //Grab the playlist id list
                List<IEFileSystemItem> tracksForTransfer = new List<IEFileSystemItem>();
                // Despite its name, this list holds the selected playlist items themselves, not
                // individual tracks.
                foreach (IEFSIMediaPlaylist pl in availablePlaylists)
                {
                    if(pl.Playlist.willCopyPlaylistInAutoTransfer)
                        tracksForTransfer.Add(pl);
                }

                // Marks the auto transfer as running and toggles the bottom bar controls before
                // queuing actions for the root's children and the chosen playlists.
                IEDeviceDatabaseManager.AutoTransferInProgress = true;
                IEMediaControl.ToggleMediaControlBottomBarControls(true);
                IEAction.AddITunesTransferActionsForTracks(true, selectedFSI.Children.ToList(), tracksForTransfer);

                IEMainWindow.ActiveWindow.ieModalDialog1.HideHandlerDialog();
                this.Close();
            }
            else
            {
                //Destroy this window, show registration window
                this.Close();
                IEMainWindow.ActiveWindow.ieModalDialog1.HideHandlerDialog(); 
                IERegisterWindowDialog rw = new IERegisterWindowDialog();
                rw.ShowModal();
            }
        }

        public void ShowAsModal()
        {
            // Clearing Content detaches the window's element tree so grid_ContentArea can be
            // hosted by the main window's modal dialog, since a WPF element can have only one
            // logical parent.
            this.Content = null;
            IEMainWindow.ActiveWindow.ieModalDialog1.ShowCustomDialog(grid_ContentArea, btn_BeginTransfer, true);
        }
    }
}
