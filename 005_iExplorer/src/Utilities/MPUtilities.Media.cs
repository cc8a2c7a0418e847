using System.Linq;

namespace iExplorer.Utilities
{
    public static partial class MPUtilities
    {
        /// <summary>
        /// Where a copied track goes under its category folder, as '|'-separated folders and file
        /// name, from the MediaTransferFilePathFormat setting: $a artist, $b album, $n track number,
        /// $t title. "\$a\$b\$n $t" gives "Artist|Album|01 Title.mp3".
        /// </summary>
        public static string GetMediaTransferCopyDestinationRelativePath(IEFSIMediaTrack fsiTrack)
        {
            MPMediaTrack track = fsiTrack.Track;
            string path = (Properties.Settings.Default.MediaTransferFilePathFormat ?? "").Replace('\\', '|').Replace('/', '|')
                .Replace("$a", RemoveInvalidFilenameChars(track.artist ?? "Unknown Artist"))
                .Replace("$b", RemoveInvalidFilenameChars(track.album ?? "Unknown Album"))
                .Replace("$n", track.trackNumberInAlbum > 0 ? track.trackNumberInAlbum.ToString("00") : "")
                .Replace("$t", RemoveInvalidFilenameChars(track.name ?? ""));
            return string.Join("|", path.Split('|').Select(x => x.Trim())) + track.FileExtension;
        }
    }
}
