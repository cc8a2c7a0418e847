using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using iExplorer.Utilities;
using iTunesLib;

namespace iExplorer.Tasks
{
    /// <summary>
    /// Queued on the iTunes import stack. Adds the track's copied file to the iTunes library and
    /// keeps the iTunes track and its persistent ID on the device track, which the metadata and
    /// playlist steps then find.
    /// </summary>
    public class IEActionImportToITunes : IETask
    {
        public IEFSIMediaTrack SrcTrack { get; }

        public override string Description => $"Importing {SrcTrack.Title} to iTunes...";

        public override string CompletionSummaryCategory => "iTunes Import";

        public IEActionImportToITunes(IEFSIMediaTrack sourceTrack) : base(null, IETaskStack.QueueItunesImport)
        {
            SrcTrack = sourceTrack;
            SrcFSI = sourceTrack;
            Task = new Task(StartAction);
            Task.ContinueWith(t =>
            {
                SrcTrack.Track.transferError = MPMediaTrackTransferErrorType.iTunesImportError;
                SrcTrack.Track.status = MPMediaTrackStatus.FailediTunesImport;
                SrcTrack.Track.TransferException = t.Exception;
            }, TaskContinuationOptions.OnlyOnFaulted);
        }

        public void StartAction()
        {
            CancelToken.ThrowIfCancellationRequested();
            var track = SrcTrack.Track;
            if (!File.Exists(track.locationOnComputer))
                throw new Exception("Track file not found on the computer: " + track.locationOnComputer);
            iTunesApp itunesApp = MPiTunesUtilities.ITunesApplication ?? throw new Exception("iTunes is not available");

            track.status = MPMediaTrackStatus.ImportingToiTunes;
            IITOperationStatus importStatus = itunesApp.LibraryPlaylist.AddFile(track.locationOnComputer);

            // Waits for iTunes in 100 ms polls, 200 of them (20 seconds) at most.
            for (int waitCounter = 0; importStatus != null && importStatus.InProgress; waitCounter++)
            {
                if (waitCounter == 200)
                    throw new TimeoutException("iTunes did not finish importing " + track.locationOnComputer);
                Thread.Sleep(100);
            }
            if (importStatus?.Tracks == null || importStatus.Tracks.Count == 0)
                throw new Exception("iTunes did not import " + track.locationOnComputer);

            // iTunes collections are 1-based.
            track.iitTrack = importStatus.Tracks[1];
            object trackObject = track.iitTrack;
            itunesApp.GetITObjectPersistentIDs(ref trackObject, out int highID, out int lowID);
            track.iTunesTrackID = highID.ToString("X8") + lowID.ToString("X8");
            track.transferError = MPMediaTrackTransferErrorType.NoError;
            track.status = MPMediaTrackStatus.OnDeviceAndPC;
        }
    }
}
