/*
 * Represents one device playlist and builds its track list lazily from the parent database
 * manager's media collection. User, Smart and Purchased playlists turn their stored trackIDs into
 * tracks. Every other category gathers all tracks whose type matches the category. The first call
 * to GetPlaylistTracks caches the list, so later changes to trackIDs or to the media collection
 * are not seen. Playlists sort by name.
 */
using System;
using System.Collections.Generic;

namespace iExplorer
{
    class MPMediaPlaylist : IComparable<MPMediaPlaylist>
    {
        // General Info
        internal IEDeviceDatabaseManager parentDDM;
        /// <summary>
        /// This is the sort key for CompareTo, so it must be set before playlists are sorted.
        /// </summary>
        internal string name;
        internal long[] trackIDs;
        /// <summary>
        /// Only GetCategoryTypePlaylist adds to this count. The path that uses track IDs leaves it
        /// unchanged.
        /// </summary>
        internal int numberOfTracks;
        internal bool isMasterList;
        internal long containerPID;
        internal bool isHidden;
        internal bool isSmartPlaylist;

        internal bool isCategoryPlaylistType;
        internal MPMediaPlaylistType categoryPlaylistType;

        /// <summary>
        /// Null until GetPlaylistTracks fills it once; after that the cached list is returned.
        /// </summary>
        private List<MPMediaTrack> trackList;
        internal bool willCopyPlaylistInAutoTransfer;
        
        internal MPMediaPlaylist(IEDeviceDatabaseManager parentDDM, MPMediaPlaylistType mediaType)
        {
            this.parentDDM = parentDDM;
            this.categoryPlaylistType = mediaType;
            // Only User playlists start out marked for copying during auto transfer.
            this.willCopyPlaylistInAutoTransfer = (mediaType == MPMediaPlaylistType.User);
        }
        
        /// <summary>
        /// Walks trackIDs in order and scans AllMediaTracks for the first track with a matching
        /// trackIDNum. An ID with no match is dropped, and an ID that appears twice adds the same
        /// track twice. Null trackIDs give an empty list. The cost grows as IDs times tracks.
        /// </summary>
        List<MPMediaTrack> GetTracksInUserTypePlaylist()
        {
            List<MPMediaTrack> trackList = new List<MPMediaTrack>();
            if (this.trackIDs != null)
            {
                for (int i = 0; i < this.trackIDs.Length; i++)
                {
                    long trackID = this.trackIDs[i];
                    foreach (MPMediaTrack media in this.parentDDM.MediaCollection.AllMediaTracks)
                    {
                        if (trackID == media.trackIDNum)
                        {
                            trackList.Add(media);
                            break;
                        }
                    }
                }
            }

            return trackList;
        }

        /// <summary>
        /// Video maps to Movie. User, Smart, Purchased and any other category not listed map to
        /// Unknown.
        /// </summary>
        MPMediaTrackType GetTrackTypeFromPlaylistType()
        {
            switch (this.categoryPlaylistType) {
                case MPMediaPlaylistType.Music:
                    return MPMediaTrackType.Music;
                case MPMediaPlaylistType.Video:
                    return MPMediaTrackType.Movie;
                case MPMediaPlaylistType.TV:
                    return MPMediaTrackType.TvShow;
                case MPMediaPlaylistType.Books:
                    return MPMediaTrackType.AudioBook;
                case MPMediaPlaylistType.Ringtones:
                    return MPMediaTrackType.Ringtone;
                case MPMediaPlaylistType.Podcasts:
                    return MPMediaTrackType.Podcast;
                case MPMediaPlaylistType.VoiceMemos:
                    return MPMediaTrackType.VoiceMemo;
                case MPMediaPlaylistType.iTunesU:
                    return MPMediaTrackType.iTunesU;
                case MPMediaPlaylistType.MusicVideos:
                    return MPMediaTrackType.MusicVideo;
                default:
                    return MPMediaTrackType.Unknown;
            }
        }

        List<MPMediaTrack> GetCategoryTypePlaylist()
        {
            MPMediaTrackType trackMediaType = this.GetTrackTypeFromPlaylistType();

            //If this is a podcast playlist, then it can display either the podcast or videopodcast tracks
            List<MPMediaTrackType> trackTypesToUse = new List<MPMediaTrackType>();
            // The mapping above never returns VideoPodcast, so in practice only a Podcasts
            // playlist reaches this branch. Such a playlist then collects both audio and video
            // podcast tracks.
            if ((trackMediaType == MPMediaTrackType.VideoPodcast) || (trackMediaType == MPMediaTrackType.Podcast)) {
                trackTypesToUse.Add(MPMediaTrackType.VideoPodcast);
                trackTypesToUse.Add(MPMediaTrackType.Podcast);
            }
            else {
                trackTypesToUse.Add(trackMediaType);
            }

            List<MPMediaTrack> trackList = new List<MPMediaTrack>();
            foreach (MPMediaTrack media in this.parentDDM.MediaCollection.AllMediaTracks) {
                if (trackTypesToUse.Contains(media.TrackType)) {
                    trackList.Add(media);
                    // Adds to the current count without resetting it first. Because
                    // GetPlaylistTracks caches the result, this normally runs only once per
                    // playlist.
                    this.numberOfTracks++;
                }
            }

            return trackList;
        }

        internal List<MPMediaTrack> GetPlaylistTracks()
        {
            if (this.trackList == null) {
                //user types are the only ones that reference individual tracks
                if ((this.categoryPlaylistType == MPMediaPlaylistType.Smart) || (this.categoryPlaylistType == MPMediaPlaylistType.Purchased) || (this.categoryPlaylistType == MPMediaPlaylistType.User)) {
                    this.trackList = this.GetTracksInUserTypePlaylist();
                }
                else { //other types just use the category
                    this.trackList = this.GetCategoryTypePlaylist();
                }
            }

            return this.trackList;
        }

        public int CompareTo(MPMediaPlaylist other)
        {
            // string.CompareTo compares using the current culture, so the sort order can differ
            // between locales.
            return this.name.CompareTo(other.name);
        }
    }
}
