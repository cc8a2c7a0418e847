/*
 * Base for media library parsers: it holds a track dictionary keyed by long and a list of category
 * playlists, where each playlist type gets at most one entry. Derived code calls
 * AddCategoryPlaylist per track, and the playlist's type and display name come from that track's
 * type.
 */
using System.Collections.Generic;
using System.Linq;
using Humanizer;

namespace iExplorer
{
    public abstract class MPMediaLibraryParserBase
	{
		/*-constructors-*/
		protected MPMediaLibraryParserBase()
		{
		}
		/*-fields-*/
		protected IEDeviceDatabaseManager _parentDDM;
		protected string _libPath;
		protected Dictionary<long, MPMediaTrack> _libraryDict = new Dictionary<long, MPMediaTrack>();
		protected List<MPMediaPlaylist> categoryPlaylists = new List<MPMediaPlaylist>();
		/*-methods-*/
		protected void AddCategoryPlaylist(MPMediaTrack fromTrack)
		{
			MPMediaPlaylistType catType = MPMediaTrack.GetPlaylistTypeFromTrackType(
				fromTrack.TrackType);

			// Unknown types and types already in the list are skipped, so repeated tracks add
			// nothing; the check scans the whole list.
			if (categoryPlaylists.Any(x => x.categoryPlaylistType == catType) ||
				catType == MPMediaPlaylistType.Unknown)
			{
				return;
			}

			categoryPlaylists.Add(new MPMediaPlaylist(_parentDDM,
				MPMediaTrack.GetPlaylistTypeFromTrackType(
					fromTrack.TrackType))
			{
				isCategoryPlaylistType = true,
				name = GetNameWithMediaPlaylistType(catType)
			});
		}
		/// <summary>
		/// Four types get fixed names; any other value falls back to its enum name in title case
		/// through Humanizer.
		/// </summary>
		private static string GetNameWithMediaPlaylistType(MPMediaPlaylistType t) => (t) switch
		{
			MPMediaPlaylistType.TV => "TV Shows",
			MPMediaPlaylistType.Video => "Movies",
			MPMediaPlaylistType.Books => "Audiobooks",
			MPMediaPlaylistType.MusicVideos => "Music Videos",
			_ => t.Humanize(LetterCasing.Title)
		};
	}
}
