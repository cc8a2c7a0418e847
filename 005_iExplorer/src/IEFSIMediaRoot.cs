/*
 * Builds the media library node of a device. Refresh waits for the device database to parse, then
 * creates one track item per media track as children and one playlist item per playlist as navbar
 * children. Playlists look their tracks up here, so this root owns the single track instance for
 * each media track. Mounting and copying expose only available tracks, and path lookup searches
 * playlists before tracks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Humanizer;
using Humanizer.Bytes;

namespace iExplorer
{
    public sealed class IEFSIMediaRoot : FileSystemItem
    {
        List<FileSystemItem> _navbarChildren;
        public IEDeviceDatabaseManager DeviceDatabaseManager => DeviceRootFSI.DeviceDatabaseManager;

        public IEFSIMediaRoot(IEDeviceRootFSI parent) : base(parent, FSItemType.MediaRoot, null, "Media Library", true)
        {

        }

        public override IEnumerable<FileSystemItem> MountedChildren
        {
            get
            {
                // Blocks until children are loaded, which also fills the _navbarChildren read on
                // the next line.
                LoadChildrenTask.StartAndWait(false);

                List<FileSystemItem> childrenList = NavbarChildren.ToList();

                // The mounted view lists playlists first, then available tracks.
                childrenList.AddRange(Children?.Where(x=>(x as IEFSIMediaTrack)?.IsAvailable ?? false));

                return childrenList;
            }
        }

        public override IEnumerable<FileSystemItem> ChildrenToCopy => Children?.Where(x => (x as IEFSIMediaTrack)?.IsAvailable ?? false);

        public override string MountedRelativePath => DisplayName;

        public override bool IsMountable => true;

        internal override List<FileSystemItem> _RefreshChildren()
        {
            // Both tracks and playlists read MediaCollection, so parsing must finish first.
            DeviceDatabaseManager.LoadAndParseMediaTask.StartAndWait(false);

            var children = DeviceDatabaseManager.MediaCollection.MediaTracks.Select(x => new IEFSIMediaTrack(this, x));

            // Playlists are rebuilt on every refresh and kept outside Children.
            _navbarChildren = DeviceDatabaseManager.MediaCollection.MediaPlaylists.Select(x => new IEFSIMediaPlaylist(this, x)).ToList<FileSystemItem>();

            IsExpandedInNavbar = true;

            return children.Cast<FileSystemItem>().ToList();
        }

        public override List<FileSystemItem> NavbarChildren => _navbarChildren;

        /// <summary>
        /// Missing lengths count as zero; the sum is taken as unsigned and then cast to long.
        /// </summary>
        public override ByteSize? AggregateFileSize => ((long)Children.Aggregate(0UL, (a, c) => a + (c.FileLength ?? 0))).Bytes();

        public override IEControlViewType ControlViewType => IEControlViewType.MediaLibrary;

        public override NavbarIconType NavbarIcon => NavbarIconType.MediaLibrary;

        public IEFSIMediaTrack FSIMediaTrackWithMPMediaTrack(MPMediaTrack mediaTrack)
        {
            // Throws if Children holds no item for this track; returns null only when Children is
            // null.
            return Children?.First(x => ((IEFSIMediaTrack)x).Track == mediaTrack) as IEFSIMediaTrack;
        }

        public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.MediaLibrary;

        public override bool IsReadOnly => true;

        public override System.Drawing.Bitmap SpecialIcon => Properties.Resources.Music256;

        public override IESpecialIconStatus SpecialIconStatus => IESpecialIconStatus.Loaded;

        public IEFSIMediaPlaylist FSIVoiceMemosPlaylist => NavbarChildren.Find(x => (x as IEFSIMediaPlaylist)?.Playlist.categoryPlaylistType == MPMediaPlaylistType.VoiceMemos) as IEFSIMediaPlaylist;

        public override FileSystemItem ChildWithPath(string displayPath)
        {
            var split = displayPath.Split('/').Compact().ToList();
            // A path with no segments resolves to this root.
            if (split.Count == 0) return this;

            LoadChildrenTask?.StartAndWait(false);

            // Names match case-insensitively, and a playlist wins over a track with the same name.
            // For example, "Workout/Song" finds playlist Workout, then asks it for "Song".
            FileSystemItem nextElement = NavbarChildren.FirstOrDefault(x => x.DisplayName.Equals(split[0], StringComparison.OrdinalIgnoreCase)) ??
                Children.FirstOrDefault(x => x.DisplayName.Equals(split[0], StringComparison.OrdinalIgnoreCase));

            if (split.Count == 1) return nextElement;

            if (nextElement == null) return null;

            return nextElement.ChildWithPath(split.RemoveIndex(0).Join("/"));
        }
    }
}
