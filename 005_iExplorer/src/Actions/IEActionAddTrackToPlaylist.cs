/*
 * Adds one device track to a named iTunes playlist through the iTunes COM library, and creates the
 * playlist when the library has none by that name. Start looks up the playlist with
 * GetPlaylistWithName, maps the source track to its iTunes track, and checks by persistent ID
 * whether the playlist already holds it. It adds the track only when it is not already there. Two
 * static collections are shared by every instance for the life of the process: a cache of
 * playlists by name, and a list of names that could not be found or created. StartAction only
 * calls Start and discards its result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TorriVo;

using iTunesLib;

namespace iExplorer.Actions
{
    internal class IEActionAddTrackToPlaylist : IEAction
    {
        private readonly IEFSIMediaTrack _srcTrack = null;
        private readonly string _playlistTarget = null;
        /// <summary>
        /// Once a name is listed here, GetPlaylistWithName returns null for it without asking
        /// iTunes again, even if iTunes later becomes available.
        /// </summary>
        private static List<string> _invalidPlaylistNames = new List<string>();

        /// <summary>
        /// Created on the first lookup and keyed by the exact playlist name, using the default
        /// case-sensitive string comparer.
        /// </summary>
        private static Dictionary<string, IITPlaylist> _cachedPlaylistDictionary = null;

        public IEActionAddTrackToPlaylist(IEFSIMediaTrack sourceTrack, string playlistTarget) : base(IEActionType.iTunesPlaylistImport, null)
        {
            _srcTrack = sourceTrack;
            _playlistTarget = playlistTarget;
        }

        public override void StartAction()
        {
            Start();
        }     
               
        /// <summary>
        /// Checks in this order: the invalid list, the cache, the library's playlists by name, and
        /// then creating the playlist. A name that reaches iTunes is recorded in one of the two
        /// static collections, so a later call for that name never queries iTunes again.
        /// </summary>
        private IITPlaylist GetPlaylistWithName(string playlistName)
        {
            if (_cachedPlaylistDictionary == null)
            {
                _cachedPlaylistDictionary = new Dictionary<string, IITPlaylist>();
            }

            IITPlaylist playlist = null;

            if (!_invalidPlaylistNames.Contains(playlistName))
            {
                if (!_cachedPlaylistDictionary.ContainsKey(playlistName))
                {

                    iTunesLib.iTunesApp iTunesApp = Utilities.MPiTunesUtilities.ITunesApplication;

                    if (iTunesApp != null)
                    {
                        try
                        {
                            IITPlaylistCollection iTunesPlaylists = iTunesApp.LibrarySource.Playlists;

                            if (iTunesPlaylists != null)
                            {
                                // Errors from this lookup are swallowed, so a lookup that throws
                                // is treated the same as a missing playlist and falls through to
                                // CreatePlaylist.
                                playlist = iTunesPlaylists[playlistName];
                            }
                        }
                        catch (Exception)
                        {

                        }

                        if (playlist == null)
                        {
                            try
                            {
                                playlist = iTunesApp.CreatePlaylist(playlistName);
                            }
                            catch (Exception err)
                            {
                                LogViewer.LogEvent(string.Format("Unable to create playlist named {0} ERROR CODE: {1}", playlistName, err.ToString()));
                            }
                        }
                    }

                    // This is also reached when ITunesApplication is null, so when iTunes is
                    // unavailable the name is marked invalid for good.
                    if (playlist != null)
                    {
                        _cachedPlaylistDictionary.Add(playlistName, playlist);
                    }
                    else
                    {
                        _invalidPlaylistNames.Add(playlistName);
                    }
                }
                else
                {
                    playlist = _cachedPlaylistDictionary[playlistName];
                }
            }

            return playlist;
        }

        /// <summary>
        /// Returns false when iTunes is unavailable, which leads Start to add the track anyway.
        /// </summary>
        private bool PlaylistContainsTrack(IITPlaylist playlist, IITTrack track)
        {
            bool track_in_playlist = false;

            iTunesLib.iTunesApp iTunesApp = Utilities.MPiTunesUtilities.ITunesApplication;

            if (iTunesApp != null)
            {
                int sourceID;
                int playistID;
                object trackAsObject = track;
                // The two ID halves are passed to get_ItemByPersistentID below in the order they
                // come back, so the playlist is searched by the track's own persistent ID, and a
                // non-null result means the track is already a member.
                iTunesApp.GetITObjectPersistentIDs(ref trackAsObject, out playistID, out sourceID);
                IITTrack trackInPlaylist = playlist.Tracks.get_ItemByPersistentID(playistID, sourceID);

                track_in_playlist = (trackInPlaylist != null);
            }

            return track_in_playlist;
        }

        /// <summary>
        /// Returns true only when AddTrack ran. It returns false when the playlist is unavailable,
        /// when the track has no iTunes counterpart, or when the track is already in the playlist.
        /// Any exception is logged and also gives false.
        /// </summary>
        public bool Start()
        {
            bool succeeded = false;

            try
            {
                // Declared as dynamic so that the AddTrack call below is bound at run time against
                // the object's actual type.
                dynamic iTunesPlaylist = GetPlaylistWithName(_playlistTarget);
                if (iTunesPlaylist != null)
                {
                    IITTrack iTunesTrack = Utilities.MPiTunesUtilities.GetInternaliTunesTrack(_srcTrack.Track);

                    if (iTunesTrack != null)
                    {
                        if (!PlaylistContainsTrack(iTunesPlaylist, iTunesTrack))
                        {
                            iTunesPlaylist.AddTrack(iTunesTrack);
                            succeeded = true;
                        }

                    }
                }
                else
                {
                    succeeded = false;
                }
            }
            catch (Exception err)
            {
                LogViewer.LogEvent(string.Format("Unable to add track to playlist: {0}", err.ToString()));
            }

            return succeeded;
        }

        public override string BusyStatusMessage
        {
            get
            {
                return string.Format("Building iTunes playlist {0}...", _playlistTarget);
            }
        }

        public override string DisplayPathTextBlock
        {
            get
            {
                // b_isFinished comes from the base action and switches the text from the ongoing
                // form to the finished form.
                if (!b_isFinished)
                {
                    return string.Format("Adding '{0}' to iTunes playlist '{1}'...", _srcTrack.DisplayName, _playlistTarget);
                }
                else
                {
                    return string.Format("Added '{0}' to iTunes playlist '{1}'...", _srcTrack.DisplayName, _playlistTarget);
                }
            }            
        }
    }
}
