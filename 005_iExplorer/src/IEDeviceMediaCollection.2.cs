/*
 * Holds the media library read from a device: its tracks, its playlists, and its artwork keyed by
 * a long id. SortMediaPlaylists reorders the playlist list in place.
 * EstablishTrackToPlaylistDependencies fills each given track's back-reference list from the given
 * playlists, so it needs both lists populated before it runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace iExplorer
{
    internal sealed class IEDeviceMediaCollection
    {
        public bool matchedDeviceMediaCollectionWithiTunesLibrary;
        private List<MPMediaTrack> _allMediaTracks;
        private List<MPMediaPlaylist> _allMediaPlaylists;
        private Dictionary<long, MPMediaArtworkInfo> _allMediaArtwork;

        internal List<MPMediaTrack> AllMediaTracks
        {
            get { return _allMediaTracks; }
            set { _allMediaTracks = value; }
        }

        internal List<MPMediaPlaylist> AllMediaPlaylists
        {
            get { return _allMediaPlaylists; }
            set { _allMediaPlaylists = value; }
        }

        internal Dictionary<long, MPMediaArtworkInfo> AllMediaArtwork
        {
            get { return _allMediaArtwork; }
            set { _allMediaArtwork = value; }
        }

        internal IEDeviceMediaCollection()
        {
            _allMediaTracks = new List<MPMediaTrack>();
            _allMediaPlaylists = new List<MPMediaPlaylist>();
            _allMediaArtwork = new Dictionary<long, MPMediaArtworkInfo>();
        }

        /// <summary>
        /// Reorders the playlists in place into three groups: playlists that are neither smart nor
        /// normal stay at the front in their original order, then the smart playlists, then the
        /// normal ones. The smart and normal groups are each sorted by the playlist type's own
        /// comparison. Example: [Normal B, Smart Z, Other, Normal A] becomes [Other, Smart Z,
        /// Normal A, Normal B].
        /// </summary>
        internal void SortMediaPlaylists()
        {
            List<MPMediaPlaylist> smartPlaylists = new List<MPMediaPlaylist>();
            List<MPMediaPlaylist> normalPlaylists = new List<MPMediaPlaylist>();

            foreach(MPMediaPlaylist mediaPlaylist in _allMediaPlaylists)
            {
                if(mediaPlaylist.categoryPlaylistType == MPMediaPlaylistType.Smart)
                {
                    smartPlaylists.Add(mediaPlaylist);
                }
                else if(mediaPlaylist.categoryPlaylistType == MPMediaPlaylistType.Normal)
                {
                    normalPlaylists.Add(mediaPlaylist);
                }
            }
            // Remove deletes the first equal element, so after these two loops only playlists of
            // neither type are left in the list.
            foreach(MPMediaPlaylist sPlaylist in smartPlaylists)
            {
                if(_allMediaPlaylists.Contains(sPlaylist))
                {
                    _allMediaPlaylists.Remove(sPlaylist);
                }
            }
            foreach(MPMediaPlaylist rPlaylist in normalPlaylists)
            {
                if(_allMediaPlaylists.Contains(rPlaylist))
                {
                    _allMediaPlaylists.Remove(rPlaylist);
                }
            }

            smartPlaylists.Sort();
            normalPlaylists.Sort();

            _allMediaPlaylists.AddRange(smartPlaylists);
            _allMediaPlaylists.AddRange(normalPlaylists);
        }

        /// <summary>
        /// For each track in the subset, rebuilds playlistsContainingThisTrack from scratch by
        /// testing every playlist in the playlist subset. Playlists outside that subset are never
        /// recorded. GetPlaylistTracks is called once per track and playlist pair, so the cost
        /// grows with tracks times playlists.
        /// </summary>
        internal void EstablishTrackToPlaylistDependencies(List<MPMediaTrack> trackSubset, List<MPMediaPlaylist> playlistSubset)
        {
            foreach(MPMediaTrack mediaTrack in trackSubset)
            {
                // Clearing the old list also empties it for anything else still holding that same
                // list object; a fresh list is then assigned either way.
                if(mediaTrack.playlistsContainingThisTrack != null)
                {
                    mediaTrack.playlistsContainingThisTrack.Clear();
                }
                mediaTrack.playlistsContainingThisTrack = new List<MPMediaPlaylist>();
                foreach(MPMediaPlaylist mPlaylist in playlistSubset)
                {
                    List<MPMediaTrack> tracksOfThisPlaylist = mPlaylist.GetPlaylistTracks();
                    // Membership follows the track type's equality, because List.Contains uses it.
                    if(tracksOfThisPlaylist.Contains(mediaTrack))
                    {
                        mediaTrack.playlistsContainingThisTrack.Add(mPlaylist);
                    }
                }
            }
        }
    }
}
