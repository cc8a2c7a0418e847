/*
 * Copies a device track's stored metadata onto its matching iTunes library track as a queued task.
 * The constructor builds an unstarted task around StartAction and adds a continuation that runs
 * only if StartAction throws; it marks the device track as a failed iTunes import with a metadata
 * error and keeps the exception. StartAction finds the iTunes track and rejects ringtones. It then
 * writes each field that has a usable value and is enabled in the user settings, and video-type
 * tracks ignore those settings.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Xml.Serialization;
using System.ComponentModel;
using System.Windows.Controls;
using iExplorer.Controls;
using iTunesLib;
using MahApps.Metro.Controls.Dialogs;
using iExplorer.Properties;

namespace iExplorer.Tasks
{
    public class IEActionSetTrackMetaData : IETask
    {
        IEFSIMediaTrack SrcTrack { get; }

        public override string Description => $"Setting Metadata for {SrcTrack.Title}...";

        public override string CompletionSummaryCategory => "Apply Metadata";

        /// <summary>
        /// Passes no task and the iTunes import queue value to the base. The Task assigned here is
        /// created unstarted, so its owner must start it; the media transfer does this after all
        /// copies for a playlist.
        /// </summary>
        public IEActionSetTrackMetaData(IEFSIMediaTrack sourceTrack) : base(null, IETaskStack.QueueItunesImport)
        {
            SrcTrack = sourceTrack;
            this.SrcFSI = sourceTrack;
            Task = new Task(StartAction);
            Task.ContinueWith(t =>
            {
                SrcTrack.Track.transferError = MPMediaTrackTransferErrorType.MetadataError;
                SrcTrack.Track.status = MPMediaTrackStatus.FailediTunesImport;
                SrcTrack.Track.TransferException = t.Exception;
            }, TaskContinuationOptions.OnlyOnFaulted);
        }

        /// <summary>
        /// Null counts as 0, so null and non-positive values are both rejected; a BPM of 0 or null
        /// leaves the iTunes value untouched.
        /// </summary>
        private bool IsValidInt(int? i)
        {
            return (i ?? 0) > 0;
        }

        /// <summary>
        /// Applies the same rule to the long millisecond times, so a start of 0 ms is never
        /// written.
        /// </summary>
        private bool IsValidInt(long? i)
        {
            return (i ?? 0) > 0;
        }

        public void StartAction()
        {
            // Cancellation is checked once, before any iTunes access; after this point the copy
            // runs to the end.
            this.CancelToken.ThrowIfCancellationRequested();
            var itTrack = SrcTrack.Track.FetchItunesTrack();
            // A failed lookup becomes an exception, so the task faults and the continuation
            // records a metadata error.
            if ( itTrack == null )
            {
                throw new Exception("unable to fetch itunes track");
            }

            MPMediaTrack t = SrcTrack.Track;
            // Ringtones fail the same way, before any field is written.
            if ( t.TrackType.In(MPMediaTrackType.Ringtone) )
            {
                throw new Exception("cannot copy metadata for ringtones");
            }
            // BPM and volume adjustment are written without checking the settings; a negative
            // volume adjustment is skipped, like zero and null.
            if ( IsValidInt(t.BPM) )
            {
                itTrack.BPM = (int)t.BPM;
            }

            if ( IsValidInt(t.relativeVolume) )
            {
                itTrack.VolumeAdjustment = (int)t.relativeVolume;
            }
            // For these types every setting-gated field below is written whenever it has a value,
            // whatever the user chose; Podcast is in this list too.
            var isVideoMedia = this.SrcTrack.Track.TrackType.In(MPMediaTrackType.Movie, MPMediaTrackType.TvShow,
                MPMediaTrackType.MusicVideo, MPMediaTrackType.VideoPodcast, MPMediaTrackType.Podcast);
            var s = Settings.Default;
            // Each block pairs one setting with one field, and empty strings or non-positive
            // numbers never overwrite the existing iTunes value.
            if ( s.iTunesMetadataTitle || isVideoMedia )
            {
                if ( !string.IsNullOrEmpty(t.name) )
                    itTrack.Name = t.name;
            }
            if ( s.iTunesMetadataAlbum || isVideoMedia )
            {
                if ( !string.IsNullOrEmpty(t.album) )
                    itTrack.Album = t.album;
            }
            if ( s.iTunesMetadataArtist || isVideoMedia )
            {
                if ( !string.IsNullOrEmpty(t.artist) )
                    itTrack.Artist = t.artist;
            }
            if ( s.iTunesMetadataComposer || isVideoMedia )
            {
                if ( !string.IsNullOrEmpty(t.composer) )
                    itTrack.Composer = t.composer;
            }
            if ( s.iTunesMetadataComment || isVideoMedia )
            {
                if ( !string.IsNullOrEmpty(t.comment) )
                    itTrack.Comment = t.comment;
            }
            if ( s.iTunesMetadataPlayCount || isVideoMedia )
            {
                if ( IsValidInt(t.playCount) )
                    itTrack.PlayedCount = (int)t.playCount;
            }
            if ( s.iTunesMetadataRating || isVideoMedia )
            {
                // Ratings of 5 or less are multiplied by 20, so 3 becomes 60 and 5 becomes 100;
                // larger values such as 80 pass through unchanged.
                if ( IsValidInt(t.rating) )
                    itTrack.Rating = (int)(t.rating <= 5 ? t.rating * 20 : t.rating);
            }
            if ( s.iTunesMetadataGenre || isVideoMedia )
            {
                if ( !string.IsNullOrEmpty(t.genre) )
                itTrack.Genre = t.genre;
            }


            if ( s.iTunesMetadataDiscNumber || isVideoMedia )
            {
                if ( IsValidInt(t.discNumber) )
                    itTrack.DiscNumber = t.discNumber;
            }
            if ( s.iTunesMetadataDiscCount || isVideoMedia )
            {
                if ( IsValidInt(t.discCount) )
                    itTrack.DiscCount = t.discCount;
            }
            if ( s.iTunesMetadataTrackNumber || isVideoMedia )
            {
                if ( IsValidInt(t.trackNumberInAlbum) )
                    itTrack.TrackNumber = t.trackNumberInAlbum;
            }
            if ( s.iTunesMetadataTrackCount || isVideoMedia )
            {
                if ( IsValidInt(t.totalTracksInAlbum) )
                    itTrack.TrackCount = t.totalTracksInAlbum;
            }
            if ( s.iTunesMetadataYear || isVideoMedia )
            {
                if ( IsValidInt(t.year) )
                    itTrack.Year = (int)t.year;
            }

            if ( s.iTunesMetadataStartTime || isVideoMedia )
            {
                // Start and finish times are in milliseconds and iTunes takes seconds. The long values are cast to int.
                if ( IsValidInt(t.startTimeInMillis) )
                    itTrack.Start = (int)(t.startTimeInMillis / 1000);
            }
            if ( s.iTunesMetadataStopTime || isVideoMedia )
            {
                // Integer division truncates, so a stop at 215999 ms becomes 215 s.
                if ( IsValidInt(t.stopTimeInMillis) )
                    itTrack.Finish = (int)(t.stopTimeInMillis / 1000);
            }
        }
    }

}
