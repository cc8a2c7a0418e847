/*
 * Imports one device media track into the iTunes library, waits for iTunes to finish, and then
 * queues follow-up actions. Start runs only the import when the track has no iTunes track yet, its
 * local copy exists and an iTunes application is available. It polls the import status until it
 * finishes or times out, then records the outcome through MarkiTunesImportActionCompleted. That
 * method updates the track's status, the UI and the auto-recover tallies shared as static fields
 * on IEAction. Metadata and playlist actions are queued whether or not the import succeeded, and
 * Start reports whether the track now has an iTunes track.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using IDeviceLibrary;

using iTunesLib;
using iExplorer.Utilities;
using System.Windows;
using System.Windows.Controls;
using System.IO;

namespace iExplorer.Actions
{
    class IEActionImportToITunes: IEAction
    {
        /// <summary>
        /// Name of the playlist that imported tracks are added to when the
        /// ImportTracksToiExplorerPlaylist setting is on.
        /// </summary>
        public const String IEXPLORER_PLAYLIST_NAME = "Imported from iExplorer";

        private readonly IEFSIMediaTrack _srcTrack;
        /// <summary>
        /// When true, every completed import counts toward the shared auto-transfer progress and
        /// result tallies.
        /// </summary>
        private readonly bool _isAutoRecover;
        /// <summary>
        /// When true, Start queues an IEActionSetTrackMetaData after the import.
        /// </summary>
        private readonly bool _setMetaData;
        public IEActionImportToITunes(IEFSIMediaTrack trackFSI, bool isAutoRecover, bool setMetaData) : base(IEAction.IEActionType.iTunesTrackImport, null)
        {
            _srcTrack = trackFSI;
            _isAutoRecover = isAutoRecover;
            _setMetaData = setMetaData;
        }

        public override void StartAction()
        {
            this.Start();
        }

        public bool Start()
        {

            // A track that already has an iTunes track skips the import but still gets the
            // metadata and playlist actions queued below.
            if (_srcTrack.Track.iitTrack == null)
            {

                var locationOnComputer = _srcTrack.Track.locationOnComputer; 
                if (System.IO.File.Exists(locationOnComputer))
                {

                    // Retrieve application from utilites.
                    iTunesApp itunesApp = MPiTunesUtilities.ITunesApplication;

                    if (itunesApp != null)
                    {

                        // The status is set and pushed to the UI before AddFile, so the track
                        // shows as importing while the wait loop runs.
                        _srcTrack.Track.status = MPMediaTrackStatus.ImportingToiTunes;
                        IEMediaControl.UpdateTrackiTunesStatus(new List<IEFSIMediaTrack> { _srcTrack });

                        IITOperationStatus importStatus = null;

                        // A throwing AddFile only logs its error and leaves importStatus null,
                        // which sends control to the failure branch at the end.
                        try
                        {
                            // Import the file
                            importStatus = itunesApp.LibraryPlaylist.AddFile(locationOnComputer);
                        }
                        catch (Exception ex)
                        {
                            TorriVo.LogViewer.LogEvent("Unable to import track to iTunes Library.  Error code: " + ex.ToString());
                        }

                        // Each poll sleeps 100 ms, so 200 polls is about 20 seconds; the counter
                        // is checked again below to skip the success branches after a timeout.
                        int waitCounter = 0;
                        if (importStatus != null)
                        {

                            // Wait for import ops to complete on this track
                            while (importStatus.InProgress)
                            {
                                // After 20 seconds the track is marked as failed.
                                Thread.Sleep(100);
                                waitCounter++;
                                // Reaching 200 marks the track failed and stops polling, so the
                                // result is recorded only once.
                                if (waitCounter == 200)
                                {
                                    _srcTrack.Track.transferError = MPMediaTrackTransferErrorType.iTunesImportError;
                                    this.MarkiTunesImportActionCompleted(MPMediaTrackStatus.FailediTunesImport);
                                    break;
                                }
                            }

                            // A finished import with a non-null Tracks collection succeeds only if
                            // it holds at least one track. With an empty collection the status is
                            // not updated here.
                            if (waitCounter < 200 && importStatus.Tracks != null)
                            {

                                // The track at index 1 becomes the track's iTunes track, and the
                                // import is marked OnDeviceAndPC with no transfer error.
                                if (importStatus.Tracks.Count > 0)
                                {
                                    // In the past, importing ringtones using this method failed because this Tracks array was empty.
                                    // We have changed our approach for uploading ringtones, which seems to work with more ringtone varieties
                                    // But in the event that the Tracks array is empty, we could return the ringtone import result, and still
                                    // have the ringtone finish copying to the device properly.
                                    this._srcTrack.Track.iitTrack = importStatus.Tracks[1];
                                    // The iTunes track ID is kept as the library match keeps it (the
                                    // device ID, which the playlists list their tracks by, stays).
                                    this._srcTrack.Track.iTunesTrackID = this._srcTrack.Track.iitTrack.trackID.ToString();
                                    this._srcTrack.Track.transferError = MPMediaTrackTransferErrorType.NoError;
                                    this.MarkiTunesImportActionCompleted(MPMediaTrackStatus.OnDeviceAndPC);
                                }

                            }
                            else if (waitCounter < 200 && _srcTrack.Track.TrackType == MPMediaTrackType.Ringtone)
                            {
                                this._srcTrack.Track.transferError = MPMediaTrackTransferErrorType.NoError;
                                this.MarkiTunesImportActionCompleted (MPMediaTrackStatus.OnDeviceAndPC);
                            }
                        }
                        else
                        {

                            _srcTrack.Track.transferError = MPMediaTrackTransferErrorType.iTunesImportError;
                            this.MarkiTunesImportActionCompleted(MPMediaTrackStatus.FailediTunesImport);
                        }
                    }
                }
            }

            // The actions below are queued after the import outcome is known, so a metadata action
            // sees the iTunes track set above, if there is one.
            if (_setMetaData)
            {
                var actionSetTrackMetaData = new IEActionSetTrackMetaData(_srcTrack);
                QueueAction(actionSetTrackMetaData, true);
            }

            if (iExplorer.Properties.Settings.Default.ImportTracksToiExplorerPlaylist)
            {
                var actionAddToPlaylist = new IEActionAddTrackToPlaylist(_srcTrack, IEXPLORER_PLAYLIST_NAME);
                QueueAction(actionAddToPlaylist, true);
            }

            // The track is added to an iTunes playlist of the same name for each device playlist
            // listed as containing it.
            if (_srcTrack.Track.playlistsContainingThisTrack != null)
            {

                foreach (var playlist in _srcTrack.Track.playlistsContainingThisTrack)
                {
                    var actionAddToPlaylist = new IEActionAddTrackToPlaylist(_srcTrack, playlist.name);
                    QueueAction(actionAddToPlaylist, true);
                }
            }


            // True also when the track already had an iTunes track before Start ran.
            var imported = _srcTrack.Track.iitTrack != null;
            return imported;
        }

        /// <summary>
        /// Applies a final import status to the track and keeps the shared auto-recover counters in
        /// step. Every counted call raises iTunesAutoTransferActionsCompleted by one. Only
        /// OnDeviceAndPC results are tallied by track type; Podcast and VideoPodcast share one
        /// counter, and other types are counted as completed but not tallied. The summary is shown
        /// once the completed count reaches totaliTunesAutoTransferActions. For example, with a
        /// total of 3, the call that raises the count to 3 shows the results.
        /// </summary>
        private void MarkiTunesImportActionCompleted(MPMediaTrackStatus newStatus)
        {

            _srcTrack.Track.status = newStatus;

            if (_isAutoRecover)
            {

                // Increment the completed transfer ops for iTunes
                IEAction.iTunesAutoTransferActionsCompleted++;

                // If the transfer was successful, tally the result by track type
                if (newStatus == MPMediaTrackStatus.OnDeviceAndPC)
                {
                    switch (_srcTrack.Track.TrackType)
                    {
                        case MPMediaTrackType.Music:
                            IEAction.iTunesRecoverTransferredCounts.transferredSongs++;
                            break;
                        case MPMediaTrackType.Movie:
                            IEAction.iTunesRecoverTransferredCounts.transferredMovies++;
                            break;
                        case MPMediaTrackType.TvShow:
                            IEAction.iTunesRecoverTransferredCounts.transferredTvShows++;
                            break;
                        case MPMediaTrackType.MusicVideo:
                            IEAction.iTunesRecoverTransferredCounts.transferredMusicVideos++;
                            break;
                        case MPMediaTrackType.Podcast:
                        case MPMediaTrackType.VideoPodcast:
                            IEAction.iTunesRecoverTransferredCounts.transferredPodcasts++;
                            break;
                        case MPMediaTrackType.iTunesU:
                            IEAction.iTunesRecoverTransferredCounts.transferrediTunesU++;
                            break;
                        case MPMediaTrackType.Ringtone:
                            IEAction.iTunesRecoverTransferredCounts.transferredRingtones++;
                            break;
                        case MPMediaTrackType.VoiceMemo:
                            IEAction.iTunesRecoverTransferredCounts.transferredVoiceMemos++;
                            break;
                    }

                }

                IEMediaControl.UpdateAutoTransferProgress(IEAction.iTunesAutoTransferActionsCompleted, IEAction.totaliTunesAutoTransferActions);
            }

            // Only a successful import marks the track as present in iTunes; a failure leaves
            // existsIniTunes as it was.
            if (newStatus == MPMediaTrackStatus.OnDeviceAndPC)
            {
                _srcTrack.Track.existsIniTunes = true;
            }

            IEMediaControl.UpdateTrackiTunesStatus(new List<IEFSIMediaTrack> { _srcTrack });

            if (_isAutoRecover && IEAction.iTunesAutoTransferActionsCompleted >= IEAction.totaliTunesAutoTransferActions)
            {

                // Falls back to "iDevice" when the device root or its display name is missing or
                // empty.
                String deviceName = _srcTrack.ParentDeviceRootFSI?.DisplayName;

                if (String.IsNullOrEmpty(deviceName))
                {
                    deviceName = "iDevice";
                }

                IEMediaControl.ShowAutoTransferCompleteResults(deviceName, IEAction.iTunesRecoverTransferredCounts);
            }
        }

        #region Display
        public override string BusyStatusMessage
        {
            get
            {
                var msg = string.Format("Importing {0} to iTunes...", _srcTrack.Title);
                return msg;
            }
        }

        public override string DisplayPathTextBlock
        {
            get
            {
                // The text switches from the in-progress wording to the past tense once
                // b_isFinished is set.
                if (!b_isFinished)
                {
                    return string.Format("Importing '{0}' into iTunes...", _srcTrack.DisplayName);
                }
                else
                {
                    return string.Format("Imported '{0}' into iTunes", _srcTrack.DisplayName);
                }
            }
        }
        #endregion
    }
}
