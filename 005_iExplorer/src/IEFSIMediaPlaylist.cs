/*
 * Represents one device media playlist as a read-only, mountable folder in the media library view.
 * Its children are not created here. Refresh asks the playlist for its tracks and looks each one
 * up among the track items already built by the parent media root, so a track is the same object
 * under the root and under every playlist that holds it. The playlist's category drives the navbar
 * icon and whether it may be auto-transferred, and mounted views expose only tracks that are
 * available.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using System.Collections;
using MahApps.Metro.IconPacks;
using System.Windows.Controls;
using Humanizer;
using Humanizer.Bytes;

namespace iExplorer
{
    public class IEFSIMediaPlaylist : FileSystemItem
    {
        private MPMediaPlaylist _playlist;

        public MPMediaPlaylist Playlist
        {
            get { return _playlist; }
            set
            {
                // Setting an equal playlist raises no events. NavbarIcon and CanAutoTranfserType
                // are announced too because both are computed from the playlist.
                if (Equals(_playlist, value)) return;
                _playlist = value;
                OnPropertyChanged(nameof(NavbarIcon));
                OnPropertyChanged(nameof(CanAutoTranfserType));
                OnPropertyChanged(nameof(Playlist));
            }
        }

        public IEFSIMediaPlaylist(FileSystemItem parentFSI, MPMediaPlaylist p) : base(parentFSI, FSItemType.MediaPlaylist, p.name, p.name, true)
        {
            Playlist = p;
            // Gives the playlist a back-reference to this node.
            Playlist.fsi = this;
        }

        public override IEnumerable<FileSystemItem> MountedChildren
        {
            get
            {
                // Only track children whose IsAvailable is true are mounted; a null Children
                // yields null.
                return Children?.Where(x => (x as IEFSIMediaTrack)?.IsAvailable ?? false);
            }
        }

        public IEFSIMediaRoot ParentMediaRoot => (IEFSIMediaRoot)ParentNode;

        public override IEControlViewType ControlViewType => IEControlViewType.MediaLibrary;

        public override bool IsMountable => true;

        public override string MountedRelativePath => DisplayName;

        internal override List<FileSystemItem> _RefreshChildren()
        {
            // Depends on the parent root having loaded its tracks, since
            // FSIMediaTrackWithMPMediaTrack uses First and throws for a track it cannot find.
            return Playlist.GetPlaylistTracks().Select(x => ParentMediaRoot.FSIMediaTrackWithMPMediaTrack(x)).Cast<FileSystemItem>().ToList();
        }

        public override List<FileSystemItem> NavbarChildren => null;

        public override NavbarIconType NavbarIcon
        {
            get
            {
                switch (Playlist.categoryPlaylistType)
                {
                    case MPMediaPlaylistType.Music:
                        return NavbarIconType.Music;
                    case MPMediaPlaylistType.Video:
                        return NavbarIconType.Movie;
                    case MPMediaPlaylistType.TV:
                        return NavbarIconType.TvShow;
                    case MPMediaPlaylistType.Books:
                        return NavbarIconType.Audiobook;
                    case MPMediaPlaylistType.Ringtones:
                        return NavbarIconType.Ringtone;
                    case MPMediaPlaylistType.Podcasts:
                        return NavbarIconType.Podcast;
                    case MPMediaPlaylistType.VoiceMemos:
                        return NavbarIconType.VoiceMemo;
                    case MPMediaPlaylistType.iTunesU:
                        return NavbarIconType.iTunesU;
                    case MPMediaPlaylistType.Smart:
                        return NavbarIconType.SmartPlaylist;
                    case MPMediaPlaylistType.Purchased:
                        return NavbarIconType.Purchased;
                    case MPMediaPlaylistType.MusicVideos:
                        // Music videos share the music icon; user playlists and any unlisted
                        // category fall through to the generic playlist icon.
                        return NavbarIconType.Music;
                    default:
                        return NavbarIconType.Playlist;
                }
            }
        }

        /// <summary>
        /// Categories that CanAutoTranfserType accepts.
        /// </summary>
        private static readonly List<MPMediaPlaylistType> autoTransferTypes = new List<MPMediaPlaylistType>() { MPMediaPlaylistType.User, MPMediaPlaylistType.Smart, MPMediaPlaylistType.MusicVideos, MPMediaPlaylistType.VoiceMemos };

        public bool CanAutoTranfserType
        {
            get 
            {
                return autoTransferTypes.Contains(Playlist.categoryPlaylistType);
            }
        }

        public override ByteSize? AggregateFileSize
        {
            get
            {
                // Sums FileLength of tracks whose byteSize is non-zero. Every child is cast to
                // IEFSIMediaTrack, so a non-track child would throw.
                return Children.Cast<IEFSIMediaTrack>().Where(x=>x.Track.byteSize != 0).Aggregate(0L, (a, c) => a + (long)c.FileLength).Bytes();
            }
        }

        public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.MediaLibrary;

        public override bool IsReadOnly => true;

        public override System.Drawing.Bitmap SpecialIcon => Properties.Resources.Music256;

        public override IESpecialIconStatus SpecialIconStatus => IESpecialIconStatus.Loaded;

        public override bool NavbarExpanderIsVisible => false;

        public override string TypeString => "Playlist";
    }
}
