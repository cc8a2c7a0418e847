/*
 * Copies a device track's metadata onto the iTunes track already linked to it. Each field is
 * written only when its user setting is on, or when the track is a movie, TV show, music video,
 * video podcast or podcast; in those cases every field is written. Strings are written only when
 * non-empty, and numbers only when positive. Ringtones return success without any change. A
 * missing iTunes track returns false, and any exception records a MetadataError on the track and
 * returns false.
 */
using System;
using System.Collections.Generic;

using System.Windows;
using System.Windows.Controls;
using iTunesLib;
using iExplorer.Utilities;

namespace iExplorer.Actions
{
    class IEActionSetTrackMetaData : IEAction
    {
        private readonly IEFSIMediaTrack _srcTrack;

        public IEActionSetTrackMetaData(IEFSIMediaTrack sourceTrack) : base(IEAction.IEActionType.iTunesTrackApplyMetaData, null)
        {
            _srcTrack = sourceTrack;
        }

        public override void StartAction()
        {
            this.Start();
        }

        #region Display
        public override string BusyStatusMessage
        {
            get
            {
                var msg = string.Format("Setting Metadata for {0}...", _srcTrack.Title);
                return msg;
            }
        }

        #endregion

        #region Source and Target
        public override List<IEFileSystemItem> SourceFSIs
        {
            // Returns a new one-item list on each read.
            get { return new List<IEFileSystemItem> { _srcTrack }; }
        }
        #endregion

        public override string DisplayPathTextBlock
        {
            get
            {
                if (!b_isFinished)
                {
                    return string.Format("Setting metadata for '{0}'...", _srcTrack.DisplayName);
                }
                else
                {
                    return string.Format("Setting metadata for '{0}'...", _srcTrack.DisplayName);
                }
            }
        }

        /// <summary>
        /// Overwrites the target only when the new string is non-null and non-empty, so a blank
        /// value keeps the existing one.
        /// </summary>
        void setIITTrackStringValue (ref string iittString, string str) {
            if (str != null && str.Length > 0) iittString = str;
        }


		/// <summary>
		/// Positive values only; null and zero are rejected.
		/// </summary>
		bool IsValidInt(int? i)    { return (i != null) && (i > 0); }
		/// <summary>
		/// Also rejects values that do not fit in an int: 3000000000 fails int.TryParse and returns
		/// false, while 120 passes.
		/// </summary>
		bool IsValidInt(long? i)   { int value; return (i != null) && (i > 0) && int.TryParse(i.ToString(), out value) && value > 0; }

        void SetMetadataAlbumArt()
        {
        }

        public bool Start()
        {
            bool success = false;

            try
            {
                IITTrack internaliTunesTrack = _srcTrack.Track.iitTrack;

                if (internaliTunesTrack == null)
                {
                    Console.Out.WriteLine("internaliTunesTrack was null, can't set metadata");
                    return false;
                }

                MPMediaTrack track = _srcTrack.Track;

                // Movies and TV shows have to have the title set in iTunes
                bool isVideo = (track.TrackType == MPMediaTrackType.Movie || track.TrackType == MPMediaTrackType.TvShow || track.TrackType == MPMediaTrackType.MusicVideo || track.TrackType == MPMediaTrackType.VideoPodcast || track.TrackType == MPMediaTrackType.Podcast);

                // Ringtones should not have any data set because it will break the ringtone
                bool bIsRingtone = track.TrackType == MPMediaTrackType.Ringtone;
                // The success value here lets callers treat ringtones as done.
                if (bIsRingtone)
                {
                    return true;
                }

                //Set BPM and Volume Adjustment
				if (IsValidInt(track.BPM))
                    internaliTunesTrack.BPM = (int)track.BPM;
				if (IsValidInt(track.relativeVolume))
                    internaliTunesTrack.VolumeAdjustment = (int)track.relativeVolume;

                //Set Media-Title
                if (iExplorer.Properties.Settings.Default.iTunesMetadataTitle || isVideo)
                    if (!string.IsNullOrEmpty(track.name))
                        internaliTunesTrack.Name = track.name;

                //Set Media-Album
                if (iExplorer.Properties.Settings.Default.iTunesMetadataAlbum || isVideo)
                    if (!string.IsNullOrEmpty(track.album))
                        internaliTunesTrack.Album = track.album;

                //Set Media-Artist
                if (iExplorer.Properties.Settings.Default.iTunesMetadataArtist || isVideo)
                    if (!string.IsNullOrEmpty(track.artist))
                        internaliTunesTrack.Artist = track.artist;

                //Set Media-Composer
                if (iExplorer.Properties.Settings.Default.iTunesMetadataComposer || isVideo)
                    if (!string.IsNullOrEmpty(track.composer))
                        internaliTunesTrack.Composer = track.composer;

                //Set Media-Comment
                if (iExplorer.Properties.Settings.Default.iTunesMetadataComment || isVideo)
                    if (!string.IsNullOrEmpty(track.comment))
                        internaliTunesTrack.Comment = track.comment;

                //Set Media-Play Count
                if (iExplorer.Properties.Settings.Default.iTunesMetadataPlayCount || isVideo)
                    if (IsValidInt(track.playCount))
                        internaliTunesTrack.PlayedCount = (int)track.playCount;

                //Set Media-Rating
                if (iExplorer.Properties.Settings.Default.iTunesMetadataRating || isVideo)
                {
                    // Values above 5 are read as a 0 to 100 scale and reduced to stars with
                    // integer division, then scaled back by 20. For example, 90 becomes 4 and is
                    // written as 80, while 3 stays 3 and is written as 60.
                    int rating = (int)track.rating;
                    if (IsValidInt(rating))
                    {
                        if (rating > 5)
                            rating = (rating / 20);
                        internaliTunesTrack.Rating = 20 * rating;
                    }
                }

                //Set Media-Genre
                if (iExplorer.Properties.Settings.Default.iTunesMetadataGenre || isVideo)
                    if (!string.IsNullOrEmpty(track.genre))
                        internaliTunesTrack.Genre = track.genre;

                //Set Media-Disc Number
                if (iExplorer.Properties.Settings.Default.iTunesMetadataDiscNumber || isVideo)
                    if (IsValidInt(track.discNumber))
                        internaliTunesTrack.DiscNumber = track.discNumber;

                //Set Media-Disc Count
                if (iExplorer.Properties.Settings.Default.iTunesMetadataDiscCount || isVideo)
                    if (IsValidInt(track.discCount))
                        internaliTunesTrack.DiscCount = track.discCount;

                //Set Media-Track Number
                if (iExplorer.Properties.Settings.Default.iTunesMetadataTrackNumber || isVideo)
                    if (IsValidInt(track.trackNumberInAlbum))
                        internaliTunesTrack.TrackNumber = track.trackNumberInAlbum;

                //Set Media-Track Count
                if (iExplorer.Properties.Settings.Default.iTunesMetadataTrackCount || isVideo)
                    if (IsValidInt(track.totalTracksInAlbum))
                        internaliTunesTrack.TrackCount = track.totalTracksInAlbum;

                //Set Media-Year
                if (iExplorer.Properties.Settings.Default.iTunesMetadataYear || isVideo)
                    if (IsValidInt(track.year))
                        internaliTunesTrack.Year = (int)track.year;

                //Set Media-Start Time
                if (iExplorer.Properties.Settings.Default.iTunesMetadataStartTime || isVideo)
                    if (IsValidInt(track.startTimeInMillis))
                        internaliTunesTrack.Start = (int)(track.startTimeInMillis / 1000);

                //Set Media-Stop Time
                if (iExplorer.Properties.Settings.Default.iTunesMetadataStopTime || isVideo)
                    if (IsValidInt(track.stopTimeInMillis))
                        internaliTunesTrack.Finish = (int)(track.stopTimeInMillis / 1000);

                SetMetadataAlbumArt();

                success = true;
            }
            catch (Exception e)
            {
                // Fields set before the exception stay set; only the error flag records the
                // failure.
                _srcTrack.Track.transferError = MPMediaTrackTransferErrorType.MetadataError;
                Console.WriteLine("Error.  Couldn't apply metadata to track.  " + e.ToString());
            }

            return success;
        }
    }
}
