using System;
using System.Collections.Generic;
using System.Linq;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace iExplorer
{
	/// <summary>
	/// A track in the MPMediaLibrary.  The track can exist on the computer and not on the device, on the device but not on the computer,
	/// or on both.  This class can point to a track by its location on the computer, or its place in the device's media library, or both.
	/// 
	/// NOTE: the path on the device is currently in MPMediaTrack.locationOnComputer instead of the location on the computer
	/// (except when appropriate)
	/// </summary>
	class MPMediaTrack
	{
		//PERSISTENT PROPERTIES
		//PERSISTENCE: ON DEVICE, IN ITUNES, AND ON COMPUTER

		/// <summary>
		/// This column ID is the primary key into all the other tables.
		/// </summary>
		internal long trackIDNum;
		internal long item_artist_pid;
		internal long album_pid;
		internal long composer_pid;
		internal long base_location_id;
		internal long location_kind_id;
		internal long category_id;
		internal long genre_id;

		/// <summary>
		/// The date this track was added to the device or computer's iTunes library.
		/// </summary>
		internal DateTime dateAdded = DateTime.MinValue;
		/// <summary>
		/// The date this track's metadata was last modified.
		/// </summary>
		internal DateTime dateLastModified = DateTime.MinValue;

		internal int trackNumberInAlbum;
		internal int totalTracksInAlbum;
		internal int discNumber;
		internal int discCount;

		internal string artist;
		internal string album;
		internal string name;
		internal string composer;
		internal string genre;
		internal uint year;

		internal string comment;
		internal string lyrics;



		/// <summary>
		/// Not sure what this is yet.  It's probably capitalized and is 4 characters "MPEG", "MP4 ", "WAV ", or "AIFF" typically.
		/// </summary>
		internal string fileType;
		/// <summary>
		/// for reference only
		/// </summary>
		internal string fileNameOnDevice;
		/// <summary>
		/// The source of the file - either iTunes Match or Apple Music or generic.
		/// </summary>
		internal string fileSource;
		/// <summary>
		/// the sample rate of the audio, in Hz.
		/// </summary>
		internal int sampleRate;
		/// <summary>
		/// full length of the track, in milliseconds.
		/// </summary>
		internal long timeInMillis;
		/// <summary>
		/// not sure what this is
		/// </summary>
		internal long startTimeInMillis;
		/// <summary>
		/// Not sure what this is.  Probably the length of the audio track regardless of whether a user has set start and stop
		/// points in the Info pane in iTunes (which updates @c timeInMillis above).
		/// </summary>
		internal long stopTimeInMillis;
		/// <summary>
		/// The size of the track in bytes.
		/// </summary>
		internal ulong byteSize;
		/// <summary>
		/// the bitrate of the audio, in bits per second (multiply by 8 to get in KBPS), variable
		/// </summary>
		internal int bitRate;
		/// <summary>
		/// (not used)
		/// </summary>
		internal long relativeVolume;
		/// <summary>
		/// (not used)
		/// </summary>
		internal long BPM;
		/// <summary>
		/// The type of audio encoding used in the track, either 1634103404 (AAC), 778924083 (MP3), or 1297106775 (Apple Lossless).
		/// </summary>
		internal int audioFormat;
		/// <summary>
		/// Track duration in seconds (length of track)
		/// </summary>
		internal double duration;


		/// <summary>
		/// (I believe this is software play count, not hardware)
		/// </summary>
		internal uint playCount;
		/// <summary>
		/// the star rating out of 100 that the user applied (20 per star).
		/// </summary>
		internal uint rating;

		/// <summary>
		/// 4 segments: 0x00000080 - [video] otherwise it's audio.
		/// Other info is unknown
		/// </summary>
		internal int mediaType;
		/// <summary>
		/// is this an iTunes Plus Track?
		/// </summary>
		internal bool isProtected;
		/// <summary>
		/// is this a purchased track?
		/// </summary>
		internal bool isPurchased;


		private bool isSong;
		private bool isAudioBook;
		private bool isMusicVideo;
		private bool isMovie;
		private bool isTVShow;
		private bool isRingtone;
		private bool isiTunesU; //can kind of be 3 things:  iTunes U video, iTunes U audio, AND/OR Podcasts
		private bool isVideoPodcast; //is iTunes U (audio or video) and/or a podcast (audio or video)
		private bool isPodcast;
		private bool isVoiceMemo;

		/// <summary>
		/// The getter checks flags in a fixed priority order, so a track with several flags set
		/// reports only the first match; Music wins over everything, and VideoPodcast must be
		/// tested before Podcast because setting VideoPodcast also sets isPodcast.
		/// </summary>
		internal MPMediaTrackType TrackType
		{
			get 
			{
				if (isSong)
				{
					return MPMediaTrackType.Music;
				}
				else if (isMovie)
				{
					return MPMediaTrackType.Movie;
				}
				else if (isTVShow)
				{
					return MPMediaTrackType.TvShow;
				}
				else if (isMusicVideo)
				{
					return MPMediaTrackType.MusicVideo;
				}
				else if (isAudioBook)
				{
					return MPMediaTrackType.AudioBook;
				}
				else if (isRingtone)
				{
					return MPMediaTrackType.Ringtone;
				}
				else if (isVideoPodcast)	//NOTE: must put before next if
				{
					return MPMediaTrackType.VideoPodcast;
				}
				else if (isPodcast)
				{
					return MPMediaTrackType.Podcast;
				}
				else if (isVoiceMemo)
				{
					return MPMediaTrackType.VoiceMemo;
				}
				else if (isiTunesU)
				{
					return MPMediaTrackType.iTunesU;
				}
				else
				{
					return MPMediaTrackType.Unknown;
				}
			}

			// The setter only ever raises one or two flags and never clears any, so assigning a
			// new type after an earlier one leaves both set and the getter's priority order
			// decides the result.
			set
			{
				switch (value)
				{
					case MPMediaTrackType.Music:
						isSong = true;
						break;
					case MPMediaTrackType.Movie:
						isMovie = true;
						break;
					case MPMediaTrackType.TvShow:
						isTVShow = true;
						break;
					case MPMediaTrackType.MusicVideo:
						isMusicVideo = true;
						break;
					case MPMediaTrackType.AudioBook:
						isAudioBook = true;
						break;
					case MPMediaTrackType.Ringtone:
						isRingtone = true;
						break;
					// Both flags are set so the track still counts as a podcast wherever isPodcast
					// alone is tested.
					case MPMediaTrackType.VideoPodcast:
						isVideoPodcast = true;
						isPodcast = true;
						break;
					case MPMediaTrackType.Podcast:
						isPodcast = true;
						break;
					case MPMediaTrackType.VoiceMemo:
						isVoiceMemo = true;
						break;
					case MPMediaTrackType.iTunesU:
						isiTunesU = true;
						break;
				}
			}
		}

		/// <summary>
		/// VideoPodcast and Podcast both map to the Podcasts playlist; any type not listed falls
		/// back to Unknown.
		/// </summary>
		internal static MPMediaPlaylistType GetPlaylistTypeFromTrackType(MPMediaTrackType mediaTrackType)
		{
			switch (mediaTrackType)
			{
				case MPMediaTrackType.Music:
				{
					return MPMediaPlaylistType.Music;
				}
				case MPMediaTrackType.Movie:
				{
					return MPMediaPlaylistType.Video;
				}
				case MPMediaTrackType.TvShow:
				{
					return MPMediaPlaylistType.TV;
				}
				case MPMediaTrackType.AudioBook:
				{
					return MPMediaPlaylistType.Books;
				}
				case MPMediaTrackType.Ringtone:
				{
					return MPMediaPlaylistType.Ringtones;
				}
				case MPMediaTrackType.VideoPodcast:
				{
					return MPMediaPlaylistType.Podcasts;
				}
				case MPMediaTrackType.Podcast:
				{
					return MPMediaPlaylistType.Podcasts;
				}
				case MPMediaTrackType.VoiceMemo:
				{
					return MPMediaPlaylistType.VoiceMemos;
				}
				case MPMediaTrackType.iTunesU:
				{
					return MPMediaPlaylistType.iTunesU;
				}
				case MPMediaTrackType.MusicVideo:
				{
					return MPMediaPlaylistType.MusicVideos;
				}
				default:
				{
					return MPMediaPlaylistType.Unknown;
				}
			}
		}

		internal MPVoiceMemoType voiceMemoType;
		internal string voiceMemoCustomLabel;

		/// <summary>
		/// Key that is used to load the artwork for this track.  If nonzero, the artwork points to a file on the device.
		/// </summary>
		internal long artwork_cache_id;
		internal string artworkFilePath; 

		/// <summary>
		/// The thumbnail that is shown in the list and album views, in WPF.
		/// Every track needs its own thumbnail --- they can't be shared, even when the image files are the same.
		/// This is probably because of the way WPF handles bitmaps.
		/// </summary>
		private ImageSource artworkImage;

		/// <summary>
		/// Each track holds its own ImageSource, so one instance should not be assigned to several
		/// tracks.
		/// </summary>
		internal ImageSource ArtworkImage
		{
			set { this.artworkImage = value; }
			get { return this.artworkImage; }
		}
		#region METADATA USED IN UI

		/// <summary>
		/// Implements a fallback title format for media tracks based on metadata present in the track
		/// </summary>
		public string ArtistTitleAlbum
		{
			// Joins album, artist and name with " - ", skipping empty parts; with album "A", no
			// artist and name "N" the result is "A - N", and with nothing set it is "(Unknown)".
			get
			{
				string fileName = "";

				// A non-null but empty album adds nothing, so the artist and name checks below
				// still see an empty string and add no leading separator.
				if (this.album != null)
				{
					fileName = album;
				}

				if (this.artist != null && this.artist.Length > 0)
				{
					if (fileName.Length > 0)
						fileName += " - ";
					fileName += this.artist;
				}

				if (this.name != null && this.name.Length > 0)
				{
					if (fileName.Length > 0)
						fileName += " - ";
					fileName += this.name;
				}

				if (fileName.Length == 0)
				{
					fileName = "(Unknown)";
				}

				// The joined text is passed through the file-name cleaner, so the result is meant
				// to be usable as a file name element.
				return iExplorer.Utilities.MPUtilities.GetCleanFileNameElement(fileName, "Media Track");
			}
		}
		#endregion

		//NONPERSISTENT PROPERTIES ----------------------------------------------------------

		internal MPMediaTrackStatus status;
		internal MPMediaTrackTransferErrorType transferError;

		internal MPiTunesTrack matchediTunesTrack;
		/// <summary>
		/// If this track was retrieved from iTunes, this holds its track ID in iTunes.  This ID stays constant if pulled from iTunes multiple times.
		/// </summary>
		internal string iTunesTrackID;
		internal bool existsIniTunes;	//iTunes on the current computer
		internal bool hasCheckedForiTunesMatch;

		internal IEDeviceDatabaseManager parentDDM;
		internal MPDatabaseType databaseType;

		internal string locationOnComputer;		//set for all tracks.  this is the full path to the file on the computer if it exists there already (if it's been imported)

		/// <summary>
		/// When retrieving tracks from the iTunes inside the MPiTunesLibrary object, this holds the actual reference to the track.
		/// </summary>
		internal iTunesLib.IITTrack iitTrack;

		internal List<MPMediaPlaylist> playlistsContainingThisTrack;



		internal MPMediaTrack(IEDeviceDatabaseManager parentDDM, MPDatabaseType databaseType)
		{
			this.parentDDM = parentDDM;
			this.databaseType = databaseType;
		}


		/// <summary>
		/// Equals for an iTunes track.  Returns true if all track name, artist, and album all roughly match
		/// </summary>
		/// <param name="iTunesTrack"></param>
		/// <returns></returns>
		internal bool Equals(MPiTunesTrack iTunesTrack)
		{
			//PUT THE WEAKEST FIRST FOR QUICKER COMPARING (song name)
			bool isEqual = LooseStringEquals(this.name, iTunesTrack.Title);

			if (isEqual == false)
			{
				return false;
			}

			//if both ringtones, ignore album, and, if they have artists, check them, too
			if (this.isRingtone && iTunesTrack.IsRingtone || this.isVoiceMemo && iTunesTrack.IsVoiceMemo)
			{
				if (this.artist == null || this.artist.Length == 0	||
					iTunesTrack.Artist == null || iTunesTrack.Artist.Length == 0)
				{
					return true;
				}
				else
				{
					return (this.artist.ToLower() == iTunesTrack.Artist.ToLower());
				}
			}

			// Artist is compared before album; a missing value on both sides counts as a match,
			// but missing on only one side does not.
			isEqual = LooseStringEquals(this.artist, iTunesTrack.Artist);

			if (isEqual == false)
			{

				return false;
			}

			isEqual = LooseStringEquals(this.album, iTunesTrack.Album);

			return isEqual;
		}
		/// <summary>
		/// Null and empty are treated alike, so null matches "", and otherwise the strings are
		/// compared after trimming and lower-casing.
		/// </summary>
		private static bool LooseStringEquals(string a, string b)
		{
			if ((a == null || a.Length == 0) && (b == null || b.Length == 0))
			{
				return true;
			}

			// Reached only when at least one side has text, so a null here means one side is empty
			// and the other is not.
			if (a == null || b == null)
			{
				return false;
			}

			return (a.Trim().ToLower() == b.Trim().ToLower());
		}
	}

}
