/*
 * Represents one device media playlist as a read-only node beneath the media library root. Its
 * children are not built from the playlist when the node is created. On first load,
 * RefreshChildren walks the playlist's tracks and reuses the matching track nodes already held by
 * the parent IEFSIMediaRoot, skipping any it cannot find, so the root's track list has to be
 * populated first. The Children getter triggers that load lazily. The icon, size and
 * preview-detail members take their values from the wrapped MPMediaPlaylist and the loaded
 * children.
 */
using System;
using System.Data.SQLite;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using BriviTor_WPF;
using TorriVo;
using CBFSNet;
using IDeviceLibrary;
using iExplorer.Utilities;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Controls.SyncOptionControls;
using iExplorer.Controls.SyncOptionControls.BackupControls;

namespace iExplorer
{
    /// <summary>
    /// ParentMediaRoot casts the parent node to IEFSIMediaRoot, so the parent given to the
    /// constructor must be one; the media root's RefreshChildren creates these nodes with itself as
    /// parent.
    /// </summary>
    internal sealed class IEFSIMediaPlaylist : IEFileSystemItem
    {
        //MPMediaPlaylist
        private MPMediaPlaylist _playlist;
        internal MPMediaPlaylist Playlist
        {
            get { return this._playlist; }
            set { this._playlist = value; }
        }

        /// <summary>
        /// Both name arguments to the base come from p.name, so p must be non-null.
        /// </summary>
        internal IEFSIMediaPlaylist(IEFileSystemItem parentFSI, MPMediaPlaylist p)
            : base(parentFSI, FSItemType.MediaPlaylist, p.name, p.name, true)
        {
            // Leaves the list empty, so the first load sees a Notloaded status and fills it from
            // the playlist.
            this._children.Clear(); //this isn't synced w/the playlist contents so remove
            this._playlist = p;
        }

        //convenience
        internal IEFSIMediaRoot ParentMediaRoot { get { return (IEFSIMediaRoot)this.ParentNode; } }

        internal override IEControlViewType ControlViewType
        {
            get { return IEControlViewType.MediaLibrary; }
        }

        public override bool IsMountable
        {
            get { return true; }
        }

        public override string MountedRelativePath
        {
            get { return DisplayName; }
        }

        public override void RefreshChildren()
        {
            // Only the first call does the work: the status moves from Notloaded to Loading to
            // Loaded, and later calls go straight to the change notification. Nothing in this
            // class sets it back to Notloaded.
            if (this._childrenAreLoaded == IEFSIChildrenLoadingStatus.Notloaded)
            {
                this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;
                lock (this._children)
                {
                    // The collection is cleared and rebuilt inside a delegate passed to
                    // IEMainWindow.InvokeOnActiveOrNow. The status becomes Loaded only after that
                    // call returns.
                    IEMainWindow.InvokeOnActiveOrNow(true, () =>
                    {
                        this._children.Clear();
                        IEFSIMediaTrack trackFSI;
                        foreach (MPMediaTrack t in this._playlist.GetPlaylistTracks())
                        {
                            // Finds the root's existing IEFSIMediaTrack for this MPMediaTrack, so
                            // the playlist shares node instances with the media root instead of
                            // creating new ones. A track the root doesn't hold comes back null and
                            // is left out. For example, a playlist of 5 tracks where 1 is missing
                            // from the root yields 4 children.
                            trackFSI = this.ParentMediaRoot.FSIMediaTrackWithMPMediaTrack(t);
                            if (trackFSI != null)
                            {
                                this._children.Add(trackFSI);
                            }
                        }
                    });
                    this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
                    this._lastRefreshChildrenDate = DateTime.Now;
                }
            }
            // Raised on every call, even when nothing was loaded, so bound views re-read Children.
            this.NotifyPropertyChanged("Children");
        }

        public override ObservableCollection<IEFileSystemItem> Children
        {
            get
            {
                // A load starts only when the media library database status is NotLoaded and this
                // playlist's children are not yet Loaded. In any other state the current _children
                // list is returned as it is.
                if (this.ParentMediaRoot.DeviceDatabaseManager.MediaLibraryDBStatus == IEDeviceDatabaseManager.DatabaseStatus.NotLoaded && (_childrenAreLoaded != IEFSIChildrenLoadingStatus.Loaded))
                {
                    this.RefreshChildren();
                }   

                return this._children;
            }
        }

        /// <summary>
        /// Playlists show no sub-entries in the navigation bar.
        /// </summary>
        public override ObservableCollection<IEFileSystemItem> NavbarChildren
        {
            get { return null; }
        }

        internal override IENavbarIconType NavbarIcon
        {
            get
            {
                // Maps the playlist's category type to a navbar icon. MusicVideos shares the Music
                // icon, and any type not listed falls through to the generic Playlist icon.
                switch (_playlist.categoryPlaylistType)
                {
                    case MPMediaPlaylistType.Music:
                        return IENavbarIconType.Music;
                    case MPMediaPlaylistType.Video:
                        return IENavbarIconType.Movie;
                    case MPMediaPlaylistType.TV:
                        return IENavbarIconType.TvShow;
                    case MPMediaPlaylistType.Books:
                        return IENavbarIconType.Audiobook;
                    case MPMediaPlaylistType.Ringtones:
                        return IENavbarIconType.Ringtone;
                    case MPMediaPlaylistType.Podcasts:
                        return IENavbarIconType.Podcast;
                    case MPMediaPlaylistType.VoiceMemos:
                        return IENavbarIconType.VoiceMemo;
                    case MPMediaPlaylistType.iTunesU:
                        return IENavbarIconType.iTunesU;
                    case MPMediaPlaylistType.Smart:
                        return IENavbarIconType.SmartPlaylist;
                    case MPMediaPlaylistType.Purchased:
                        return IENavbarIconType.Purchased;
                    case MPMediaPlaylistType.MusicVideos:
                        return IENavbarIconType.Music;
                    default:
                        return IENavbarIconType.Playlist;
                }
            }
        }

        public ulong AggregateFileSize
        {
            get
            {
                ulong total = 0UL;
                // Every child is cast to IEFSIMediaTrack, which matches what RefreshChildren adds.
                // Tracks with a byteSize of 0 add nothing; for example, children of 3 MB, 0 and 2
                // MB total 5 MB.
                foreach (IEFSIMediaTrack fsi in this._children)
                {
                    if (fsi.Track.byteSize > 0)
                    {
                        total += fsi.FileLength.Value;
                    }   
                }
                return total;
            }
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
            // The setter ignores values, so the status stays Loaded for the fixed resource icon.
            set { }
        }

        /// <summary>
        /// Null or empty values are dropped, so the preview shows no blank rows.
        /// </summary>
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
            if (Playlist.isCategoryPlaylistType)
            {
                AddValueToPreviewDetailsList(items, "Type:", "Categorical Playlist");
            }
            else
            {
                AddValueToPreviewDetailsList(items, "Type:", "User Playlist");
            }
            // Uses the playlist's own numberOfTracks. This can differ from the loaded child count
            // when some tracks were not found in the media root.
            AddValueToPreviewDetailsList(items, "Items:", Playlist.numberOfTracks.ToString());
            return items;
        }
    }
    
}
