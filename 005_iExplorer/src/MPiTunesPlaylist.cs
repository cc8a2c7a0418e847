/*
 * Holds one playlist's title, track list and two numeric IDs behind plain get/set properties, with
 * no logic of its own.
 */
using System.Collections.Generic;

namespace iExplorer
{
    class MPiTunesPlaylist
    {
        string title;
        List<MPiTunesTrack> playlistTracks;
        long playlistID;
        long persistentID;

        internal string Title
        {
            get
            {
                return title;
            }
            set
            {
                title = value;
            }
        }

        internal List<MPiTunesTrack> PlaylistTracks
        {
            get
            {
                return playlistTracks;
            }
            set
            {
                // The list is stored by reference, so changes made through the caller's list show
                // up here.
                playlistTracks = value;
            }
        }

        internal long PlaylistID
        {
            get
            {
                return playlistID;
            }
            set
            {
                playlistID = value;
            }
        }
        
        internal long PersistentID
        {
            get
            {
                return persistentID;
            }
            set
            {
                persistentID = value;
            }
        }

    }
}
