/*
 * Acts as the top node of a device's media library, turning the parsed media database into
 * browsable nodes. RefreshChildren loads in two phases. While the database is NotLoaded, it starts
 * LoadAndParseMediaLibrary and shows a loading message. Once the database reports Loaded, a later
 * call builds one IEFSIMediaTrack per track as children and one IEFSIMediaPlaylist per playlist as
 * navbar children, then hides the message. Playlists later resolve their tracks through
 * FSIMediaTrackWithMPMediaTrack against this track list, and DeviceDatabaseManager must be
 * assigned before any refresh.
 */
using System;
using System.Data.SQLite;
using System.Windows;
using System.Windows.Controls;
using System.Linq;
using System.ComponentModel;
using System.Collections.Generic;
using BriviTor_WPF;
using TorriVo;
using CBFSNet;
using IDeviceLibrary;
using iExplorer.Utilities;
using iExplorer.Database_Parsing.General;
using iExplorer.Database_Parsing.Media;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Controls.SyncOptionControls;
using iExplorer.Controls.SyncOptionControls.BackupControls;

namespace iExplorer
{
    internal sealed class IEFSIMediaRoot : IEFileSystemItem
    {
        /// <summary>
        /// Set through the DeviceDatabaseManager property, not the constructor. Both
        /// RefreshChildren and the playlist Children getter read it, so it must be set before
        /// either runs.
        /// </summary>
        private IEDeviceDatabaseManager _deviceDatabaseManager;
        internal IEDeviceDatabaseManager DeviceDatabaseManager
        {
            get { return this._deviceDatabaseManager; }
            set { this._deviceDatabaseManager = value; }
        }

        internal IEFSIMediaRoot(IEDeviceRootFSI parent)
            : base(parent, FSItemType.MediaRoot, null, "Media Library", true)
        {
        }

        public override string MountedRelativePath
        {
            get { return this.DisplayName; }
        }

        public override bool IsMountable
        {
            get { return true; }
        }
        
        public override void RefreshChildren()
        {
            //caller should lock the children

            if (this.DeviceDatabaseManager.MediaLibraryDBStatus == IEDeviceDatabaseManager.DatabaseStatus.NotLoaded)
            {
                // Starts the database load. This call does not build children even if the status
                // changes, because the branch below is an else-if; the nodes appear only on a
                // later RefreshChildren call.
                this.DeviceDatabaseManager.LoadAndParseMediaLibrary();
                if (IETabItemControl.GlobalActiveTabItemControl != null)
                {
                    IETabItemControl.GlobalActiveTabItemControl.ShowLoadingUIElement(true, "Loading media library, please wait...");
                }
            }
            else if (this.DeviceDatabaseManager.MediaLibraryDBStatus == IEDeviceDatabaseManager.DatabaseStatus.Loaded)
            {
                // Guarded so the nodes are built once per Notloaded status. Repeat calls after
                // loading only hide the loading UI and raise the notifications again.
                if (this._childrenAreLoaded == IEFSIChildrenLoadingStatus.Notloaded)
                {
                    this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;
                    IEMainWindow.InvokeOnActiveOrNow(true, () =>
                    {
                        this._children.Clear();
                        IEFSIMediaTrack trackFSI;
                        foreach (MPMediaTrack t in this.DeviceDatabaseManager.MediaCollection.AllMediaTracks)
                        {
                            // Each track gets a new node with this root as its parent; playlists
                            // later reuse these instances.
                            trackFSI = new IEFSIMediaTrack(this, t);
                            this._children.Add(trackFSI);
                        }

                        this._navbarChildren.Clear();
                        IEFSIMediaPlaylist playlistFSI;
                        foreach (MPMediaPlaylist p in this.DeviceDatabaseManager.MediaCollection.AllMediaPlaylists)
                        {
                            // Playlists go to _navbarChildren, not _children, so Children holds
                            // only tracks. AggregateFileSize and FSIMediaTrackWithMPMediaTrack
                            // rely on that when they cast every child to IEFSIMediaTrack.
                            playlistFSI = new IEFSIMediaPlaylist(this, p);
                            this._navbarChildren.Add(playlistFSI);
                        }
                    });
                    this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
                    this._lastRefreshChildrenDate = DateTime.Now;

                    // Auto-mounting runs right after the nodes exist and again at the end of the
                    // method. The second run also happens on calls that built nothing.
                    IEMountDevice.HandleAutoMounting();
                }

                if (IETabItemControl.GlobalActiveTabItemControl != null)
                {
                    IETabItemControl.GlobalActiveTabItemControl.ShowLoadingUIElement(false, "");
                }
            }
            // Both notifications are raised in every database state, including NotLoaded.
            this.NotifyPropertyChanged("Children");
            this.NotifyPropertyChanged("NavbarChildren");

            IEMountDevice.HandleAutoMounting();
        }

        public override void RefreshNavbarChildren()
        {
            //Disabled to load all at once - can change this later to have faster load to just show navbar contents and load bottom when clicked..
        }

        public ulong AggregateFileSize
        {
            get
            {
                ulong total = 0UL;
                // Sums each track's FileLength, which the track node takes from its byteSize; an
                // empty library gives 0.
                foreach (IEFSIMediaTrack fsi in this._children)
                {
                    total += fsi.FileLength.Value;
                }
                return total;
            }
        }

        internal override IEControlViewType ControlViewType
        {
            get { return IEControlViewType.MediaLibrary; }
        }

        internal IEDeviceRootFSI DeviceRootFSI
        {
            get { return ((IEDeviceRootFSI)this.ParentNode); }
        }

        //Really breaks away from the other items as it's the root of data (as opposed to a generic container like a directory)
        internal override IENavbarIconType NavbarIcon
        {
            get { return IENavbarIconType.MediaLibrary; }
        }

        internal IEFSIMediaTrack FSIMediaTrackWithMPMediaTrack(MPMediaTrack mediaTrack)
        {
            // A linear scan over every track child, so a playlist refresh costs about playlist
            // length times library size comparisons. Returns null when no node wraps the given
            // track, for example before the root's children are built.
            foreach (IEFSIMediaTrack trackFSI in this._children)
            {
                if (trackFSI.Track == mediaTrack)
                {
                    return trackFSI;
                }
            }
            return null;
        }

        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get { return IECenterAreaViewMode.MediaLibrary; }
        }

        public override bool IsReadOnly()
        {
            return true;
        }

        
        public override string SpecialIconPath
        {
            get
            {
                return "/iExplorer;component/Images/Custom Folder Images/Music256.png";
            }
        }

        public override IESpecialIconStatus SpecialIconStatus
        {
            get { return IESpecialIconStatus.Loaded; }
            set { }
        }

        private void AddValueToPreviewDetailsList(List<IEPreviewDetailsBindingItem> l, string name, string value)
        {
            if (String.IsNullOrEmpty(value))
            {
                return;
            }
            l.Add(new IEPreviewDetailsBindingItem(name, value));
        }

        public override List<IEPreviewDetailsBindingItem> GetPreviewDetailsBindingItems()
        {
            List<IEPreviewDetailsBindingItem> items = new List<IEPreviewDetailsBindingItem>();
            AddValueToPreviewDetailsList(items, "Type:", "Media Library");
            // Counts through Children, which holds tracks only, so playlists are not included in
            // the item count.
            AddValueToPreviewDetailsList(items, "Item(s):", this.Children.Count.ToString());
            return items;
        }

        internal IEFSIMediaPlaylist FSIVoiceMemosPlaylist
        {
            get 
            {
                IEFSIMediaPlaylist retVal = null;
                // Returns the first navbar playlist whose category type is VoiceMemos, or null
                // when none matches.
                foreach (IEFSIMediaPlaylist fsi in this.NavbarChildren)
                {
                    if (fsi.Playlist.categoryPlaylistType == MPMediaPlaylistType.VoiceMemos)
                    {
                        retVal = fsi;
                        break;
                    }
                }
                return retVal;
            }
        }
    }
}
