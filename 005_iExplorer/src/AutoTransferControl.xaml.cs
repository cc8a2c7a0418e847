/*
 * Shows a modal summary of how many device tracks still need to go to iTunes and lets the user
 * choose which eligible playlists to include in the transfer. When the media root's children
 * change, OnSelectedFSIChanged recomputes the track counts and raises change notices for the
 * derived playlist properties. Clicking Begin builds a map from playlist name to tracks and hands
 * it to a UserActionMediaTransfer task. The dialog's visibility is driven only by IsOpen, which
 * ShowAsModal sets and Close clears.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Runtime.CompilerServices;
using iExplorer.Tasks;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using iExplorer.Main_Window.Special_Views.Media.Post_Auto_Transfer;

namespace iExplorer
{
    public partial class AutoTransferControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// The setter raises PropertyChanged only when the text actually changes.
        /// </summary>
        String _modalTitle = "Auto Transfer Media to iTunes";
        public String ModalTitle
        {
            get
            {
                return _modalTitle;
            }
            set
            {
                if (String.Equals(_modalTitle, value))
                    return;
                _modalTitle = value;
                OnPropertyChanged("ModalTitle");
            }
        }

        /// <summary>
        /// Set once in the constructor; every count and playlist list is derived from it.
        /// </summary>
        public IEFSIMediaRoot SelectedFSI { get; }
  

        /// <summary>
        /// Counts are kept as strings so they can be bound directly; OnSelectedFSIChanged is the
        /// only code here that writes them.
        /// </summary>
        String _countOfTracksToTransfer;
        public String countOfTracksToTransfer
        {
            get
            {
                return _countOfTracksToTransfer;
            }
            set
            {

                if (String.Equals(_countOfTracksToTransfer, value))
                    return;
                _countOfTracksToTransfer = value;
                OnPropertyChanged("countOfTracksToTransfer");
            }
        }
        String _countOfTracksAlreadyIniTunes;
        public String countOfTracksAlreadyIniTunes
        {
            get
            {
                return _countOfTracksAlreadyIniTunes;
            }
            set
            {

                if (String.Equals(_countOfTracksAlreadyIniTunes, value))
                    return;
                _countOfTracksAlreadyIniTunes = value;
                OnPropertyChanged("countOfTracksAlreadyIniTunes");
            }
        }
        String _countOfTotalTracksOnDevice;
        public String countOfTotalTracksOnDevice
        {
            get
            {
                return _countOfTotalTracksOnDevice;
            }
            set
            {

                if (String.Equals(_countOfTotalTracksOnDevice, value))
                    return;
                _countOfTotalTracksOnDevice = value;
                OnPropertyChanged("countOfTotalTracksOnDevice");
            }
        }

        bool _IsOpen;
        public bool IsOpen
        {
            get
            {
                return _IsOpen;
            }
            set
            {
                if (_IsOpen == value)
                    return;
                _IsOpen = value;
                OnPropertyChanged("IsOpen");
            }
        }


        /// <summary>
        /// Rebuilt on every read, so callers get a new list each time. It returns null when there
        /// is no root or the root has no navbar children.
        /// </summary>
        public List<MPMediaPlaylist> availablePlaylists
        {
            get
            {
                var SelectedFSI = this.SelectedFSI;

                if (SelectedFSI == null)
                    return null;

                var children = SelectedFSI.NavbarChildren;

                if (children == null)
                    return null;


                // Cast throws if any navbar child is not an IEFSIMediaPlaylist; only playlists
                // whose CanAutoTranfserType is true are kept.
                return children.Cast<IEFSIMediaPlaylist>().ToList().FindAll(x => x.CanAutoTranfserType).Select(x => x.Playlist).ToList();
            }
        }
        
        /// <summary>
        /// The subset of available playlists whose willCopyPlaylistInAutoTransfer flag is set, or
        /// null when none are available.
        /// </summary>
        public List<MPMediaPlaylist> checkedPlaylists
        {
            get
            {
                return availablePlaylists?.FindAll(x => x.willCopyPlaylistInAutoTransfer);
            }
        }
        /// <summary>
        /// Yields null rather than "0" when availablePlaylists is null.
        /// </summary>
        public String countOfPlaylistsToTransfer
        {
            get
            {
                return checkedPlaylists?.Count.ToString();
                
            }
        }

        

        public AutoTransferControl(IEFSIMediaRoot fsiRoot)
        {
            SelectedFSI = fsiRoot;

            // Counts are filled in before InitializeComponent, so the XAML sees populated values
            // when it loads.
            OnSelectedFSIChanged();
            InitializeComponent();


            SelectedFSI.PropertyChanged += SelectedFSI_PropertyChanged;

        }

        void SelectedFSI_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only the Children and ChildrenAreLoading names trigger a recount; any other property
            // change is ignored.
            if(e.PropertyName.In("Children","ChildrenAreLoading"))
                OnSelectedFSIChanged();
        }
        

        public event PropertyChangedEventHandler PropertyChanged;
        void OnSelectedFSIChanged()
        {
            //Update Numbers
            var trackChildren = SelectedFSI.DeviceDatabaseManager.MediaCollection.MediaTracks;
            // iCloud-only tracks are excluded from every count. Example: 10 tracks, 2 in iCloud,
            // and 3 of the other 8 already in iTunes give total 8, already 3, to transfer 5.
            var totalFSITracks = trackChildren.FindAll(x => !x.DeviceFileIsInICloud).Count;
            var alreadyExistIniTunes = trackChildren.FindAll(x => !x.DeviceFileIsInICloud && x.existsIniTunes).Count;
            var valueLeft = totalFSITracks - alreadyExistIniTunes;
            countOfTracksToTransfer = valueLeft.ToString();
            countOfTracksAlreadyIniTunes = alreadyExistIniTunes.ToString();
            countOfTotalTracksOnDevice = totalFSITracks.ToString();

            //List changed
            OnPropertyChanged("availablePlaylists");
            // The playlist properties are computed getters, so bindings refresh only when these
            // names are raised.
            OnPropertyChanged("checkedPlaylists");
            OnPropertyChanged("ChildrenAreLoading");
            OnPropertyChanged("countOfPlaylistsToTransfer");

            // Subscribes to each playlist so that toggling its checkbox updates the playlist
            // count.
            if (availablePlaylists != null)
                foreach (var item in availablePlaylists)
                    item.PropertyChanged += playlistPropertyChanged;

        }

        public void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        void playlistPropertyChanged(object sender, PropertyChangedEventArgs e)
        {

            // Only the checkbox flag affects the count; other playlist changes are ignored.
            if (e.PropertyName == "willCopyPlaylistInAutoTransfer")
                OnPropertyChanged("countOfPlaylistsToTransfer");
        }
       

        private void btn_CheckAll_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Sets the flag on every available playlist; the count text then refreshes through
            // playlistPropertyChanged.
            availablePlaylists?.ForEach(x => x.willCopyPlaylistInAutoTransfer = true);
        }

        private void btn_CheckNone_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            availablePlaylists?.ForEach(x => x.willCopyPlaylistInAutoTransfer = false);
        }

        private void btn_Cancel_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            Close();
        }

        private void btn_BeginTransfer_Click(object sender, RoutedEventArgs e)
        {
            // If registration is required, the method stops here and no transfer starts.
            if (RegistrationManager.AssertRegistrationRequired(false, "Auto Transfer")) return;

            
            //Do the transfer!

            List<IEFSIMediaTrack> selectedTracks = SelectedFSI.Children.Where(t => t.IsAvailable).Cast<IEFSIMediaTrack>().ToList();
            // Each checked playlist is mapped back to its file-system item so that its loaded
            // tracks can be read.
            List <IEFSIMediaPlaylist> selectedPlaylists = checkedPlaylists?.Select(x => x.fsi).Cast<IEFSIMediaPlaylist>().ToList();

            // Key "" holds the root's available tracks; every other key is a unique playlist name.
            Dictionary<string,List<IEFSIMediaTrack>> selectedTracksByPlaylist = new Dictionary<string,List<IEFSIMediaTrack>>();
            
            // Tracks not belonging to a Playlist go at the top (Playlist name = "")
            selectedTracksByPlaylist.Add("", selectedTracks);
                
            
            if(selectedPlaylists != null)
                foreach (var item in selectedPlaylists)
                {
                    // Make sure this playlist is loaded, probably will be but might not be if user selected the check boxes before clicking the playlist and waiting for load.
                    item.LoadChildrenTask?.StartAndWait(false);

                    //Set the Playlist name and add to the tracks
                    string playListName = item.DisplayName;
                    var i = 0;
                    // Makes duplicate names unique. Example: a third "Road" finds "Road" and "Road
                    // 1" taken and becomes "Road 2". An empty name becomes " 1" because "" is
                    // already in use.
                    while (selectedTracksByPlaylist.Keys.Contains(playListName))
                    {
                        playListName = string.Format("{0} {1}", item.DisplayName, ++i);
                    }

                    selectedTracksByPlaylist.Add(playListName, item.Children.Cast<IEFSIMediaTrack>().ToList());
                }


            //Start the Transfer process
            var task = new UserActionMediaTransfer(selectedTracksByPlaylist);
            // The task is started and the dialog closes immediately; the control does not wait for
            // the transfer to finish.
            task.Start();
            Close();
        }


        public void ShowAsModal()
        {
            // Without an active main window nothing happens, and IsOpen stays false.
            if (IEMainWindow.ActiveWindow != null)
            {
                IEMainWindow.ActiveWindow.MDDialog = this;
                IsOpen = true;
            }
        }

        public void Close()
        {
            IsOpen = false;
        }
    }
}
