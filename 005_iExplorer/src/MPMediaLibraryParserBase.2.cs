/*
 * Shared state for media library parsers: the owning database manager, the library path, a track
 * map keyed by 64-bit ID, and the category playlists built while tracks are read.
 */
using System;
using System.Collections.Generic;
using System.Windows;

namespace iExplorer
{
    abstract class MPMediaLibraryParserBase
    {
        protected IEDeviceDatabaseManager _parentDDM;

        protected string _libPath;
        protected Dictionary<Int64, MPMediaTrack> _libraryDict = new Dictionary<Int64, MPMediaTrack>();
        protected List<MPMediaPlaylist> categoryPlaylists = new List<MPMediaPlaylist>();

        /// <summary>
        /// Adds at most one category playlist per playlist type derived from the track's type.
        /// Names come from the enum value, with four types given display names, so a TV track
        /// yields a playlist named TV Shows.
        /// </summary>
        protected void AddCategoryPlaylist(MPMediaTrack fromTrack)
        {
            foreach (MPMediaPlaylist pl in categoryPlaylists)
            {
                if (pl.categoryPlaylistType == MPMediaTrack.GetPlaylistTypeFromTrackType(fromTrack.TrackType)) return;
            }
            MPMediaPlaylist musicPL = new MPMediaPlaylist(_parentDDM, MPMediaTrack.GetPlaylistTypeFromTrackType(fromTrack.TrackType));
            musicPL.isCategoryPlaylistType = true;
            musicPL.name = musicPL.categoryPlaylistType.ToString();
            if (musicPL.categoryPlaylistType == MPMediaPlaylistType.TV) musicPL.name = "TV Shows";
            else if (musicPL.categoryPlaylistType == MPMediaPlaylistType.Video) musicPL.name = "Movies";
            else if (musicPL.categoryPlaylistType == MPMediaPlaylistType.Books) musicPL.name = "Audiobooks";
            else if (musicPL.categoryPlaylistType == MPMediaPlaylistType.MusicVideos) musicPL.name = "Music Videos";
            categoryPlaylists.Add(musicPL);
        }
    }
}
