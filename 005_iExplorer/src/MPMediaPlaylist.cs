/*
 * Models one media playlist from a device database and works out its tracks on demand.
 * GetPlaylistTracks chooses a strategy from categoryPlaylistType. Smart, User and Purchased
 * playlists look up each stored track ID in the parent manager's media collection. Every other
 * type collects all collection tracks whose TrackType matches the playlist's category. The first
 * result is cached in trackList and returned on later calls. fsi, name and
 * willCopyPlaylistInAutoTransfer raise PropertyChanged only when the assigned value differs from
 * the current one.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;

namespace iExplorer
{
	public class MPMediaPlaylist : System.IComparable<MPMediaPlaylist>, INotifyPropertyChanged
	{
		public IEDeviceDatabaseManager parentDDM;

		private IEFSIMediaPlaylist _fsi;
		public IEFSIMediaPlaylist fsi
		{
			get { return _fsi; }
			set
			{
				// Reassigning an equal item returns early, so listeners are not notified for a
				// change that did not happen.
				if (Equals(_fsi, value))
				{
					return;
				}
				_fsi = value;
				OnPropertyChanged();
			}
		}

		private string _name;
		public string name
		{
			get { return _name; }
			set
			{
				// The comparison is ordinal, so a change of case alone, such as "Mix" to "mix",
				// still counts as a change and raises the event.
				if (string.Equals(_name, value, System.StringComparison.Ordinal))
				{
					return;
				}
				_name = value;
				OnPropertyChanged();
			}
		}
		/// <summary>
		/// IDs compared against trackIDNum of the collection's tracks; only read for Smart, User
		/// and Purchased playlists.
		/// </summary>
		public long[] trackIDs;
		/// <summary>
		/// Category playlists add their match count here when their tracks are first resolved.
		/// </summary>
		public int numberOfTracks;
		public bool isMasterList;
		public long containerPID;
		public bool isHidden;
		public bool isSmartPlaylist;
		public bool isCategoryPlaylistType;
		public MPMediaPlaylistType categoryPlaylistType;
		/// <summary>
		/// Null until the first GetPlaylistTracks call; after that it holds the resolved list for
		/// the life of the instance.
		/// </summary>
		private List<MPMediaTrack> trackList;

		public event PropertyChangedEventHandler PropertyChanged;

		private bool _willCopyPlaylistInAutoTransfer;
		public bool willCopyPlaylistInAutoTransfer
		{
			get { return _willCopyPlaylistInAutoTransfer; }
			set
			{
				if (_willCopyPlaylistInAutoTransfer == value)
				{
					return;
				}
				_willCopyPlaylistInAutoTransfer = value;
				OnPropertyChanged();
			}
		}

		public MPMediaPlaylist(IEDeviceDatabaseManager parentDDM, MPMediaPlaylistType mediaType)
		{
			this.parentDDM = parentDDM;
			this.categoryPlaylistType = mediaType;
			// Only User playlists start marked for copying. The value goes through the property,
			// so it uses the same change check as later assignments.
			willCopyPlaylistInAutoTransfer = mediaType == MPMediaPlaylistType.User;
		}

		#region Methods

		/// <summary>
		/// Walks trackIDs in order and, for each ID, scans the collection linearly and takes the
		/// first track whose trackIDNum matches. IDs with no match are skipped, so the list can be
		/// shorter than trackIDs, and a repeated ID yields the same track twice. A null trackIDs
		/// gives an empty list.
		/// </summary>
		private List<MPMediaTrack> GetTracksInUserTypePlaylist()
		{
			List<MPMediaTrack> tracksInPlaylist = new List<MPMediaTrack>();

			if (trackIDs != null)
			{
				for (int slot = 0; slot < trackIDs.Length; slot++)
				{
					long iPodLibraryTrackID = trackIDs[slot];
					foreach (MPMediaTrack track in parentDDM.MediaCollection.MediaTracks)
					{
						if (iPodLibraryTrackID == track.trackIDNum)
						{
							tracksInPlaylist.Add(track);
							break;
						}
					}
				}
			}
			return tracksInPlaylist;
		}

		/// <summary>
		/// Translates the playlist category into the track type it lists, e.g. Video gives Movie
		/// and Books gives AudioBook. Smart, User, Purchased and any other unlisted category give
		/// Unknown.
		/// </summary>
		private MPMediaTrackType GetTrackTypeFromPlaylistType()
		{
			MPMediaTrackType ofType = MPMediaTrackType.Unknown;

			switch (categoryPlaylistType)
			{
				case MPMediaPlaylistType.Music:
					ofType = MPMediaTrackType.Music;
					break;

				case MPMediaPlaylistType.Video:
					ofType = MPMediaTrackType.Movie;
					break;

				case MPMediaPlaylistType.TV:
					ofType = MPMediaTrackType.TvShow;
					break;

				case MPMediaPlaylistType.Books:
					ofType = MPMediaTrackType.AudioBook;
					break;

				case MPMediaPlaylistType.Ringtones:
					ofType = MPMediaTrackType.Ringtone;
					break;

				case MPMediaPlaylistType.Podcasts:
					ofType = MPMediaTrackType.Podcast;
					break;

				case MPMediaPlaylistType.VoiceMemos:
					ofType = MPMediaTrackType.VoiceMemo;
					break;

				case MPMediaPlaylistType.iTunesU:
					ofType = MPMediaTrackType.iTunesU;
					break;

				case MPMediaPlaylistType.MusicVideos:
					ofType = MPMediaTrackType.MusicVideo;
					break;
			}

			return ofType;
		}

		private List<MPMediaTrack> GetCategoryTypePlaylist()
		{
			MPMediaTrackType ofType = GetTrackTypeFromPlaylistType();
			List<MPMediaTrackType> desiredTrackTypes = new List<MPMediaTrackType>();

			// A Podcasts playlist maps to Podcast, and this branch widens it so that both Podcast
			// and VideoPodcast tracks are listed.
			if (ofType.In(MPMediaTrackType.VideoPodcast, MPMediaTrackType.Podcast))
			{
				desiredTrackTypes.Add(MPMediaTrackType.VideoPodcast);
				desiredTrackTypes.Add(MPMediaTrackType.Podcast);
			}
			else
			{
				desiredTrackTypes.Add(ofType);
			}

			List<MPMediaTrack> tracksInPlaylist = parentDDM.MediaCollection.MediaTracks.Where(x => desiredTrackTypes.Contains(x.TrackType)).ToList();
			// Adds rather than assigns. GetPlaylistTracks caches its result, so this runs at most
			// once per instance.
			this.numberOfTracks += tracksInPlaylist.Count;
			return tracksInPlaylist;
		}

		/// <summary>
		/// Returns the cached list when present; otherwise resolves by track ID or by category and
		/// stores the result. The same list instance is returned on every later call.
		/// </summary>
		public List<MPMediaTrack> GetPlaylistTracks()
		{
			if (trackList != null)
			{
				return trackList;
			}

			bool shouldByUserType = categoryPlaylistType.In(MPMediaPlaylistType.Smart,
																											MPMediaPlaylistType.User,
																											MPMediaPlaylistType.Purchased);

			trackList = shouldByUserType ? GetTracksInUserTypePlaylist() : GetCategoryTypePlaylist();
			return trackList;
		}

		#endregion

		public int CompareTo(MPMediaPlaylist other)
		{
			// Orders playlists by name using the culture-sensitive string comparison of
			// string.CompareTo.
			return name.CompareTo(other.name);
		}

		/// <summary>
		/// CallerMemberName fills in the calling property's name, e.g. "name" when called from the
		/// name setter.
		/// </summary>
		public virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
