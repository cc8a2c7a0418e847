namespace iExplorer
{
    /// <summary>
    /// How many items of each kind one transfer to iTunes imported; reset when a transfer starts
    /// and shown in the results page when it ends.
    /// </summary>
    public class iTunesRecoverResults
    {
        public uint transferredSongs;
        public uint transferredMovies;
        public uint transferredTvShows;
        public uint transferredMusicVideos;
        public uint transferredPodcasts;
        public uint transferrediTunesU;
        public uint transferredRingtones;
        public uint transferredVoiceMemos;
    }
}
