using System;
using System.Threading.Tasks;
using iExplorer.Utilities;
using iTunesLib;

namespace iExplorer.Tasks
{
    /// <summary>
    /// Puts an imported track into the iTunes playlist of that name, making the playlist when
    /// iTunes has none; a track already in it is not added twice. The transfer's lookups cache the
    /// playlists and their members.
    /// </summary>
    public class IEActionAddTrackToPlaylist : IETask
    {
        public IEFSIMediaTrack SrcTrack { get; }
        public string PlaylistName { get; }
        private UserActionMediaTransfer Transfer { get; }

        public override string Description => $"Adding {SrcTrack.Title} to iTunes playlist {PlaylistName}...";

        public IEActionAddTrackToPlaylist(IEFSIMediaTrack sourceTrack, string playlistName, UserActionMediaTransfer transfer) : base(null, IETaskStack.QueueItunesImport)
        {
            SrcTrack = sourceTrack;
            SrcFSI = sourceTrack;
            PlaylistName = playlistName;
            Transfer = transfer;
            Task = new Task(StartAction);
        }

        public void StartAction()
        {
            CancelToken.ThrowIfCancellationRequested();
            iTunesApp itunesApp = MPiTunesUtilities.ITunesApplication ?? throw new Exception("iTunes is not available");
            IITTrack itunesTrack = SrcTrack.Track.FetchItunesTrack() ?? throw new Exception("unable to fetch iTunes track");

            if (Transfer.ItunesPlaylistLookup(PlaylistName) == null)
                itunesApp.CreatePlaylist(PlaylistName);
            // Declared dynamic, as AddTrack belongs to the user playlist the lookup returns.
            dynamic playlist = Transfer.ItunesPlaylistLookup(PlaylistName) ?? throw new Exception("unable to create iTunes playlist " + PlaylistName);

            object trackObject = itunesTrack;
            itunesApp.GetITObjectPersistentIDs(ref trackObject, out int highID, out int lowID);
            // Keyed as the transfer's lookup keys its members: low ID, then high ID.
            string key = lowID.ToString() + highID.ToString();
            var members = Transfer.ItunesTrackCollectionLookup(PlaylistName);
            if (members.Contains(key))
                return;

            playlist.AddTrack(itunesTrack);
            members.Add(key);
        }
    }
}
