/*
 * Holds one media item read from a device's media database: its metadata, row ids, iTunes match
 * state and copy status, plus computed values for display. The track kind is stored as private
 * flags that TrackType maps to and from a single enum, and that enum also maps to a playlist type.
 * Setters for status, transfer error, exception, artwork and kind raise PropertyChanged for
 * themselves and for the icon, colour and tooltip values derived from them. Helpers build a file
 * name from artist, album and title, compare the track against an iTunes library track, and look
 * up the matching iTunes COM track by persistent id.
 */
using iExplorer.Utilities;
using iTunesLib;
using PGK.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Media;
using Humanizer;
using MahApps.Metro.IconPacks;

namespace iExplorer
{
    public class MPMediaTrack : INotifyPropertyChanged
    {
        #region Public Properties

        /// <summary>
        /// Which database the track came from; set only by the constructor, together with
        /// parentDDM.
        /// </summary>
        public MPDatabaseType databaseType;
        public IEDeviceDatabaseManager parentDDM;

        // row id in mediaDB
        public long trackIDNum;

        // foreign keys to other row ids where appropriate
        public long item_artist_pid;
        public long album_pid;
        public long composer_pid;
        public long base_location_id;
        public long location_kind_id;
        public long category_id;
        public long genre_id;

        // simple properties
        public int trackNumberInAlbum;
        public int totalTracksInAlbum;

        public int discNumber;
        public int discCount;

        public string artist;
        public string album;
        public string name;
        public string composer;
        public string genre;
        public uint year;
        public string comment;
        public string lyrics;
        public string fileType;
        public string fileNameOnDevice;
        public string fileSource; // iTunes_Control path, no iTunes_Control
        public int sampleRate;

        /// <summary>
        /// One of two duration sources: TimeDuration prefers duration and falls back to this value.
        /// </summary>
        public long timeInMillis;
        public long startTimeInMillis;
        public long stopTimeInMillis;

        public ulong byteSize;
        public int bitRate;
        public long relativeVolume;
        public long BPM;

        public int audioFormat;

        /// <summary>
        /// Read as milliseconds by TimeDuration, and used only when positive.
        /// </summary>
        public double duration;

        public uint playCount;
        public uint rating;
        public int likedState;

        public DateTime? dateAdded;
        public DateTime? dateLastModified;

        public int mediaType;
        public bool isProtected;
        public bool isPurchased;

        public MPVoiceMemoType voiceMemoType;
        public string voiceMemoCustomLabel;

        // now breaking things out
        private bool isSong;
        /// <summary>
        /// These flags are written only through the TrackType setter, which sets one to true and
        /// never clears any, so when several are set the getter's check order decides the reported
        /// kind.
        /// </summary>
        private bool isAudioBook;
        private bool isMusicVideo;
        private bool isMovie;
        private bool isTVShow;
        private bool isRingtone;
        private bool isiTunesU;
        private bool isVideoPodcast;
        private bool isPodcast;
        private bool isVoiceMemo;

        public long artwork_cache_id;
        public string artworkFilePath;
        /// <summary>
        /// Set when the track is matched to an iTunes library entry; FetchItunesTrack uses its
        /// persistent id.
        /// </summary>
        public MPiTunesTrack matchediTunesTrack;
        public string iTunesTrackID;
        public bool existsIniTunes;
        /// <summary>
        /// Until this is true, the icon and colour stay neutral whatever the status.
        /// </summary>
        public bool hasCheckedForiTunesMatch;

        #endregion

        /// <summary>
        /// Path of the copy on the computer; FileExistsOnComputer checks it on disk on each read.
        /// </summary>
        public string locationOnComputer;
        /// <summary>
        /// Cached COM track, filled by FetchItunesTrack.
        /// </summary>
        public IITTrack iitTrack;

        public List<MPMediaPlaylist> playlistsContainingThisTrack;

        #region Track Status + File Copy

        private MPMediaTrackStatus _status;

        public MPMediaTrackStatus status
        {
            get { return _status; }
            set
            {
                // Icon, colour and tooltip are computed from status, so they are announced along
                // with it.
                if (_status == value) return;
                _status = value;
                OnPropertyChanged(nameof(iTunesIconKind));
                OnPropertyChanged(nameof(iTunesIconForeground));
                OnPropertyChanged(nameof(StatusToolTip));
                OnPropertyChanged(nameof(status));
            }
        }

        private MPMediaTrackTransferErrorType _transferError;

        public MPMediaTrackTransferErrorType transferError
        {
            get { return _transferError; }
            set
            {
                if (_transferError == value) return;
                _transferError = value;
                OnPropertyChanged(nameof(StatusToolTip));
                OnPropertyChanged(nameof(transferError));
            }
        }

        private Exception _transferException;
        public Exception TransferException
        {
            get { return _transferException; }
            set
            {
                if (Equals(_transferException, value)) return;
                _transferException = value;
                OnPropertyChanged(nameof(StatusToolTip));
                OnPropertyChanged(nameof(TransferException));
            }
        }

        #endregion

        #region MPMediaTrack Contructor

        public MPMediaTrack(IEDeviceDatabaseManager parentDDM, MPDatabaseType databaseType)
        {
            this.parentDDM = parentDDM;
            this.databaseType = databaseType;
        }

        #endregion

        #region Properties

        /// <summary>
        /// The getter reports the first set flag in the order Music, Movie, TvShow, MusicVideo,
        /// AudioBook, Ringtone, VideoPodcast, Podcast, VoiceMemo, iTunesU, and Unknown when none is
        /// set.
        /// </summary>
        public MPMediaTrackType TrackType
        {
            get
            {
                if (isSong) return MPMediaTrackType.Music;
                if (isMovie) return MPMediaTrackType.Movie;
                if (isTVShow) return MPMediaTrackType.TvShow;
                if (isMusicVideo) return MPMediaTrackType.MusicVideo;
                if (isAudioBook) return MPMediaTrackType.AudioBook;
                if (isRingtone) return MPMediaTrackType.Ringtone;
                if (isVideoPodcast) return MPMediaTrackType.VideoPodcast;
                if (isPodcast) return MPMediaTrackType.Podcast;
                if (isVoiceMemo) return MPMediaTrackType.VoiceMemo;
                if (isiTunesU) return MPMediaTrackType.iTunesU;
                return MPMediaTrackType.Unknown;
            }

            set
            {
                // Compares against the derived kind, so setting the kind already reported changes
                // nothing and raises no event.
                if (TrackType == value) return;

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
                    case MPMediaTrackType.VideoPodcast:
                        // A video podcast sets both flags; because isVideoPodcast is checked
                        // before isPodcast, it reads back as VideoPodcast while also carrying the
                        // podcast flag.
                        isVideoPodcast = isPodcast = true;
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

                // Unknown matches no case, so no flag changes, yet this event is still raised.
                OnPropertyChanged(nameof(TrackType));
            }
        }

        /// <summary>
        /// Movie maps to Video and both podcast kinds map to Podcasts; Unknown and any unlisted
        /// value give Unknown.
        /// </summary>
        public static MPMediaPlaylistType GetPlaylistTypeFromTrackType(MPMediaTrackType mediaTrackType)
        {
            switch (mediaTrackType)
            {
                case MPMediaTrackType.Music:
                    return MPMediaPlaylistType.Music;
                case MPMediaTrackType.Movie:
                    return MPMediaPlaylistType.Video;
                case MPMediaTrackType.TvShow:
                    return MPMediaPlaylistType.TV;
                case MPMediaTrackType.AudioBook:
                    return MPMediaPlaylistType.Books;
                case MPMediaTrackType.Ringtone:
                    return MPMediaPlaylistType.Ringtones;
                case MPMediaTrackType.VideoPodcast:
                case MPMediaTrackType.Podcast:
                    return MPMediaPlaylistType.Podcasts;
                case MPMediaTrackType.VoiceMemo:
                    return MPMediaPlaylistType.VoiceMemos;
                case MPMediaTrackType.iTunesU:
                    return MPMediaPlaylistType.iTunesU;
                case MPMediaTrackType.MusicVideo:
                    return MPMediaPlaylistType.MusicVideos;
                default:
                    return MPMediaPlaylistType.Unknown;
            }
        }

        /// <summary>
        /// A track with no iTunes_Control path is treated as stored in iCloud rather than on the
        /// device.
        /// </summary>
        public bool DeviceFileIsInICloud => string.IsNullOrEmpty(fileSource);

        #endregion

        #region Image Handling

        /// <summary>
        /// Backing field for ArtworkImage.
        /// </summary>
        private ImageSource _iTunesStoreArtwork;

        public ImageSource ArtworkImage
        {
            get { return _iTunesStoreArtwork; }
            set
            {
                if (Equals(_iTunesStoreArtwork, value)) return;
                _iTunesStoreArtwork = value;
                OnPropertyChanged(nameof(ArtworkImage));
            }
        }

        #endregion

        public string VirtualFileName
        {
            get
            {
                // Example: artist "A", album "B", name "C" and a fileSource ending in .mp3 give "A
                // - B - C.mp3". If the sanitized name is blank, "Unknown Media Track" is used
                // instead, and a null extension appends nothing.
                string nameCombined = new List<string> {artist, album, name}.Compact().Join(" - ");
                string sanitizedCombinedName = nameCombined.SanitizeFilename();
                
                string fileName = string.IsNullOrWhiteSpace(sanitizedCombinedName) ? "Unknown Media Track" : sanitizedCombinedName;

                fileName += FileExtension;

                return fileName;
            }
        }

        public string FileExtension
        {
            get
            {
                // GetExtension includes the dot. It returns null for null input and empty text
                // when there is no extension. The length check counts the dot, so empty or
                // overlong extensions yield null.
                string extension = Path.GetExtension(fileSource);

                if (extension == null || !extension.Length.IsBetween(2, 4))
                {
                    return null;
                }

                return extension;
            }
        }

        /// <summary>
        /// Overload for iTunes tracks, not an override of object.Equals. Titles must match ignoring
        /// case, and a null name never matches.
        /// </summary>
        public bool Equals(MPiTunesTrack iTunesTrack)
        {
            if (name?.Equals(iTunesTrack.Title, StringComparison.OrdinalIgnoreCase) != true)
                return false;

            // if is ring-tone/voice memo and doesn't have artist + device file track does => false
            if (isRingtone && iTunesTrack.IsRingtone || isVoiceMemo && iTunesTrack.IsVoiceMemo)
                return string.IsNullOrEmpty(artist) || string.IsNullOrEmpty(iTunesTrack.Artist) ||
                       artist.Equals(iTunesTrack.Artist, StringComparison.OrdinalIgnoreCase);

            // Other kinds need artist and album to match exactly, case included, with null treated
            // as empty. Ringtones and voice memos, handled above, match on title alone when either
            // artist is missing, and otherwise on artist ignoring case.
            return (artist ?? "").Equals(iTunesTrack.Artist ?? "") && (album ?? "").Equals(iTunesTrack.Album ?? "");
        }

        /// <summary>
        /// Example: a duration of 1234.7 truncates to 1234 ms. With duration 0 and timeInMillis
        /// 5000 the result is 5 s, and with neither positive it is zero.
        /// </summary>
        public TimeSpan TimeDuration => System.TimeSpan.FromMilliseconds((duration > 0 ? (long) duration : (timeInMillis > 0) ? timeInMillis : 0));

        public PackIconFontAwesomeKind iTunesIconKind
        {
            get
            {
                // Before the iTunes match check has run, the neutral outline circle is shown
                // whatever the status.
                if (!hasCheckedForiTunesMatch) return PackIconFontAwesomeKind.CircleO;
                
                switch (status)
                {
                    case MPMediaTrackStatus.OnDeviceOnly:
                        return PackIconFontAwesomeKind.iCloudUploadSolid;
                    case MPMediaTrackStatus.OnDeviceAndPC:
                        return PackIconFontAwesomeKind.CheckCircleSolid;
                    case MPMediaTrackStatus.FailedTransfer:
                    case MPMediaTrackStatus.FailediTunesImport:
                        return PackIconFontAwesomeKind.TimesCircleSolid;
                    case MPMediaTrackStatus.CopyingFile:
                        return PackIconFontAwesomeKind.GripLinesVertical;
                    case MPMediaTrackStatus.ImportingToiTunes:
                        return PackIconFontAwesomeKind.ExclamationTriangleSolid;
                    case MPMediaTrackStatus.QueuedForiTunesImport:
                        return PackIconFontAwesomeKind.QuestionCircleSolid;
                    case MPMediaTrackStatus.InICloud:
                        return PackIconFontAwesomeKind.CloudUploadAltSolid;
                    default:
                        return PackIconFontAwesomeKind.CircleO;
                }
            }
        }

        public string iTunesIconForeground
        {
            get
            {
                // WPF Color.ToString gives a #AARRGGBB string, e.g. #FF0000FF for blue; unchecked
                // tracks and in-progress states share dark grey.
                if (!hasCheckedForiTunesMatch)
                    return Colors.DarkGray.ToString();

                switch (status)
                {
                    case MPMediaTrackStatus.OnDeviceOnly:
                        return Colors.Blue.ToString();
                    case MPMediaTrackStatus.OnDeviceAndPC:
                        return Colors.Green.ToString();
                    case MPMediaTrackStatus.FailedTransfer:
                    case MPMediaTrackStatus.FailediTunesImport:
                        return Colors.Red.ToString();
                    case MPMediaTrackStatus.CopyingFile:
                        return Colors.DarkGray.ToString();
                    case MPMediaTrackStatus.ImportingToiTunes:
                        return Colors.DarkGray.ToString();
                    case MPMediaTrackStatus.QueuedForiTunesImport:
                        return Colors.DarkGray.ToString();
                    case MPMediaTrackStatus.InICloud:
                        return Colors.Gray.ToString();
                    default:
                        return Colors.DarkGray.ToString();
                }
            }
        }


        /// <summary>
        /// With an exception present, it shows the humanized error kind followed by the message;
        /// otherwise it shows the humanized status name, e.g. OnDeviceOnly becomes On Device Only.
        /// </summary>
        public string StatusToolTip => TransferException != null ? $"{transferError.Humanize(LetterCasing.Title)}:  {TransferException.Message}" : $"{status.ToString().Humanize(LetterCasing.Title)}";

        #region Helpers

        public IITTrack FetchItunesTrack()
        {
            // Returns the cached COM track; a null result is not cached, so later calls retry the
            // lookup.
            if (iitTrack != null) return iitTrack;
            
            if (matchediTunesTrack != null)
            {
                string persistentTrackId = matchediTunesTrack.PersistentID;

                iTunesApp iTunes = MPiTunesUtilities.ITunesApplication;

                if (iTunes != null)
                {
                    // The 16-hex-digit persistent id is split into high and low 32-bit halves. For
                    // example, 0123456789ABCDEF gives 0x01234567 and 0x89ABCDEF, and the latter
                    // parses to a negative int because hex parsing fills all 32 bits. Ids shorter
                    // than 16 characters throw from Substring.
                    int persidHigh = int.Parse(persistentTrackId.Substring(0, 8), NumberStyles.HexNumber);
                    int persidLow = int.Parse(persistentTrackId.Substring(8, 8), NumberStyles.HexNumber);

                    iitTrack = iTunes.LibraryPlaylist.Tracks.get_ItemByPersistentID(persidHigh, persidLow);
                }
            }

            return iitTrack;
        }

        public bool FileExistsOnComputer => locationOnComputer != null && File.Exists(locationOnComputer);

        #endregion

        #region INotifyPropertyChanged Handling

        /// <summary>
        /// The attribute targets the event's backing delegate field, so subscribers are left out of
        /// serialization.
        /// </summary>
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate to a local first keeps the null check and the invoke on the
            // same value if a handler unsubscribes in between.
            PropertyChangedEventHandler eh = PropertyChanged;
            eh?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
