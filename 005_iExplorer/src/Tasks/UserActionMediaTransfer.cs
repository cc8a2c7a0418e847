/*
 * Transfers device media into the iTunes media folder and the iTunes library as one user action
 * that spawns child tasks. The constructors turn their input into a map from playlist name to
 * tracks, using an empty key for tracks that join no playlist, and Init wraps StartAction in a
 * task. StartAction handles the playlist-less tracks first and then each named playlist, passing
 * along one transfer limit for unregistered use. For each track, CopyTracks copies the file,
 * starts the iTunes import, sets playlist membership and defers metadata until its loop ends.
 * Every child goes onto ChildTasks, which the completion alert summarises.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Forms;
using Alert = iExplorer.Utilities.Alert.Alert;
using WF = System.Windows.Forms;
using iTunesLib;
using MahApps.Metro.Controls.Dialogs;
using Path = System.IO.Path;
using File = System.IO.File;
using MaterialDesignThemes.Wpf;
using iExplorer.Properties;
using iExplorer.Utilities;

namespace iExplorer.Tasks
{
    public class UserActionMediaTransfer : UserActionTask
    {
        /// <summary>
        /// Per-action caches keyed by playlist name, filled by the lookup methods at the end of the
        /// class; the playlist-add child tasks are handed this object.
        /// </summary>
        public Dictionary<string, IITPlaylist> _itunesPlaylistLookup { get; } = new Dictionary<string, IITPlaylist>();
        public Dictionary<string, List<string>> _itunesTrackCollectionLookup { get; } = new Dictionary<string, List<string>>();

        bool _setMetadata = true;
        public bool SetMetadata
        {
            get => _setMetadata;
            set
            {
                // Each setter raises a change notification only when the value actually changes.
                if ( _setMetadata == value )
                {
                    return;
                }

                _setMetadata = value;
                OnPropertyChanged(nameof(SetMetadata));
            }
        }

        bool _importToItunes = true;
        public bool ImportToItunes
        {
            get => _importToItunes;
            set
            {
                if ( _importToItunes == value )
                {
                    return;
                }

                _importToItunes = value;
                OnPropertyChanged(nameof(ImportToItunes));
            }
        }

        private AggregateException _ag;

        public AggregateException AggretatedException
        {
            get => _ag;
            set
            {
                if ( Equals(_ag, value) )
                {
                    return;
                }

                _ag = value;
                OnPropertyChanged(nameof(AggretatedException));
            }
        }

        /// <summary>
        /// Holds TargetRootDirectory once it is computed, so the iTunes query and the settings
        /// write happen once per successful lookup.
        /// </summary>
        private DictionaryCache Cache { get; } = new DictionaryCache();

        public Dictionary<string, List<IEFSIMediaTrack>> TracksToImportByPlaylist { get; }

        public override string CompletionSnack => "Media import complete";

        public UserActionMediaTransfer(Dictionary<string, List<IEFSIMediaTrack>> tracksToImportByPlaylist) : base(null)
        {
            TracksToImportByPlaylist = tracksToImportByPlaylist;
            Init();
        }

        public UserActionMediaTransfer(List<IEFSIMediaTrack> tracksToImport, string targetPlaylistName = null) : base(null)
        {
            TracksToImportByPlaylist = new Dictionary<string, List<IEFSIMediaTrack>>();
            // A null playlist name is stored as the empty key, which StartAction treats as no
            // playlist.
            TracksToImportByPlaylist.Add(targetPlaylistName ?? string.Empty, tracksToImport);
            Init();
        }

        public UserActionMediaTransfer(List<IEFSIMediaPlaylist> playlistsToImport) : base(null)
        {
            TracksToImportByPlaylist = new Dictionary<string, List<IEFSIMediaTrack>>();

            // Dictionary.Add throws if two playlists share a display name, and Cast throws if a
            // child is not a media track.
            playlistsToImport.ForEach(x => TracksToImportByPlaylist.Add(x.DisplayName, x.Children.Cast<IEFSIMediaTrack>().ToList()));
            Init();
        }

        private void Init()
        {
            Description = "Trasferring media";
            Task = new Task(StartAction);
            // The continuation has no options, so the snack and the alert appear after success,
            // fault or cancellation alike.
            Task.ContinueWith(x =>
            {
                ShowCompletionSnack();
                ShowCompletionAlert();
            });
        }

        private void ShowCompletionAlert()
        {
            var msg = "The media transfer process completed with the following actions: \r\n\r\n";
            // Child tasks are grouped by category and then by completion state, which gives a
            // heading such as "Apply Metadata Actions" followed by comma-separated counts per
            // state.
            var completionSummaryCategories = ChildTasks.GroupBy(x => x.CompletionSummaryCategory).Select(grp => new { catName = grp.Key, childTasks = grp.ToList()}).ToList();
            var summaryLines = completionSummaryCategories.Select(g =>
            {
                var csgLines = g.childTasks
                    .GroupBy(x => x.CompletionState).Select(grp => new { state = grp.Key, childTasks = grp.ToList()})
                    .Select(csg => $"{csg.childTasks.Count} {csg.state}").ToList()
                    .Join(", ");
                return $"{g.catName} Actions\r\n   {csgLines}";
            }).ToList().Join("\r\n\r\n");
            msg += summaryLines;
            var anyFaultedTasks = ChildTasks.Any(x => x.Task.IsFaulted);
            if ( anyFaultedTasks )
            {
                var errorLines = "\r\n\r\n======Errors======\r\n\r\n";
                // Lists only the first message of each faulted child's exception, one per
                // paragraph.
                errorLines += ChildTasks.Where(x => x.Task.IsFaulted).Select(x => $"{x.Task.Exception.Messages().First()}").Join("\r\n\r\n");
                msg += errorLines;
            }

            var alert = Alert.ShowAsync("Media Transfer Complete", msg);
            if ( RegistrationManager.AppIsNotRegistered )
            {
                // The registration prompt runs only after the alert task finishes.
                alert.ContinueWith(t2 => RegistrationManager.AssertRegistrationRequired(true, "Media Transfer"));

            }
        }

        public UserActionMediaTransfer(IEFSIMediaPlaylist playlist) : this(new List<IEFSIMediaPlaylist>() { playlist })
        {

        }

        public UserActionMediaTransfer(IEFSIMediaTrack track, string targetPlaylistName = null) : this(new List<IEFSIMediaTrack>() { track }, targetPlaylistName)
        {

        }

        private void StartAction()
        {

            var playlistlessTracks = TracksToImportByPlaylist.ContainsKey(string.Empty) ? TracksToImportByPlaylist[string.Empty] : null;
            // -1 means unlimited; an unregistered app gets 10 for the whole action, reduced by the
            // count each CopyTracks call returns.
            var transferLimit = RegistrationManager.AppIsRegistered ? -1 : 10;

            if ( playlistlessTracks != null )
            {
                var transferredCount = this.CopyTracks(null, playlistlessTracks, transferLimit);
                transferLimit -= transferredCount;
            }

            // Named playlists follow; a RegistrationRequiredException from any call ends
            // StartAction and skips the remaining playlists.
            TracksToImportByPlaylist.Where(x => x.Key != string.Empty).ForEach(x =>
            {
                var transferredCount = this.CopyTracks(x.Key, x.Value, transferLimit);
                transferLimit -= transferredCount;
            });
        }

        private int CopyTracks(string playlistName, List<IEFSIMediaTrack> tracks, int transferLimit = -1)
        {
            var counter = 0;
            Description = string.IsNullOrEmpty(playlistName) ? $"Importing tracks" : $"Building playlist '{playlistName}'";

            var handlers = new List<IETask>();

            // The predicate runs lazily as the loop advances and, while a limit is set, increments
            // counter for every track it sees, including rejected ones. With a limit of 6 and 8
            // tracks, tracks 1 to 6 pass, 7 and 8 are dropped, and counter ends at 8. With -1,
            // counter stays 0.
            foreach (var t in tracks.Where(x =>
            {
                if ( transferLimit >= 0 )
                {
                    return counter++ < transferLimit;
                }

                return true;
            }))
            {
                CancelToken.ThrowIfCancellationRequested();

                // The file is copied only when it is not yet on the computer and the track is
                // available; otherwise an already completed task is used.
                var copyFileTask = (!t.Track.FileExistsOnComputer && t.IsAvailable) ? CopyTrackFileTask(t).Task : Task.CompletedTask;
                // A failed copy makes Wait throw, so the track skips its iTunes and playlist
                // steps; the continuation set in CopyTrackFileTask records the failure on the
                // track.
                try
                {
                    copyFileTask.Wait();
                }
                catch ( Exception )
                {
                    continue;

                }
                // Tracks that already carry an iTunes ID skip both the import and the metadata
                // step.
                var requiresItunesSync = string.IsNullOrEmpty(t.Track.iTunesTrackID) && t.IsAvailable;
                Task importToItunesTask = null;

                if ( requiresItunesSync )
                {
                    // The import starts at once, but its metadata task is only collected in
                    // handlers and runs after every track of this call has been processed.
                    var iTunesImportTask = new IEActionImportToITunes(t) { CancelToken = CancelToken };
                    ChildTasks.Push(iTunesImportTask);
                    importToItunesTask = iTunesImportTask.Task;
                    iTunesImportTask.Start();
                }

                IETask setTrackMetadataTask = null;
                if ( requiresItunesSync )
                {
                    setTrackMetadataTask = new IEActionSetTrackMetaData(t) { CancelToken = CancelToken };
                    handlers.Add(setTrackMetadataTask);
                    ChildTasks.Push(setTrackMetadataTask);
                }

                IETask setPlaylistMembershipTask = null;
                // Membership is set only for named playlists, and the task is started only after
                // the import task has been waited on.
                if ( !string.IsNullOrEmpty(playlistName) && t.IsAvailable )
                {
                    setPlaylistMembershipTask = new IEActionAddTrackToPlaylist(t, playlistName, this) { CancelToken = CancelToken };
                    ChildTasks.Push(setPlaylistMembershipTask);
                }
                // Exceptions here are swallowed so that one track cannot stop the loop; the
                // faulted child tasks still appear in the completion alert's error list.
                try
                {
                    importToItunesTask?.Wait();
                    setPlaylistMembershipTask?.StartAndWait(false);

                }
                catch ( Exception e )
                {

                }
            }
            try
            {
                // Metadata tasks run one at a time; if one throws, ForEach stops there, the
                // remaining ones are not started, and the exception is swallowed.
                handlers.ForEach(t => t.StartAndWait(false));
            }
            catch ( Exception e )
            {
            }


            // Throws once this call's examined tracks reach the remaining limit: a limit of 10
            // with exactly 10 tracks gives 10 - 10 = 0, so the exception follows even though all
            // 10 were handled.
            if ( RegistrationManager.AppIsNotRegistered && transferLimit - counter <= 0 )
            {
                throw new RegistrationRequiredException("iExplorer's demo is limited to transferring 10 or fewer tracks per batch");
            }
            // Returns the number of tracks the filter examined, which StartAction subtracts from
            // the shared limit.
            return counter;
        }

        private IETask CopyTrackFileTask(IEFSIMediaTrack t)
        {
            // The destination is the cached iTunes media root joined with the track's relative
            // path and passed through IncrementFilePathIfNeeded.
            var destPath = MPUtilities.IncrementFilePathIfNeeded(Path.Combine(TargetRootDirectory, t.RelativeMediaTransferPath));
            var tsk = new Task(() => { t.CopyFileToPath(destPath, CancelToken); } );
            tsk.ContinueWith(tt =>
            {
                t.Track.status = MPMediaTrackStatus.FailedTransfer;
                t.Track.transferError = MPMediaTrackTransferErrorType.CopyFileError;
                t.Track.TransferException = tt.Exception;
            }, TaskContinuationOptions.OnlyOnFaulted);
            // Wrapped as a child task under "Track Transfer" so the completion alert counts it; it
            // is started here and returned for the caller to wait on.
            var iETask = new IETask(tsk, $"Copying {t.DisplayName}", null)
            {
                CompletionSummaryCategory = "Track Transfer",
                SrcFSI = t,
                TargetPath = destPath,
            };
            ChildTasks.Push(iETask);
            iETask.Start();
            return iETask;
        }

        private string TargetRootDirectory
        {
            get
            {
                const string cacheKey = "iExplorer.Tasks.UserActionMediaTransfer.TargetRootDirectory";
                if ( this.Cache.Contains(cacheKey) )
                {
                    return this.Cache.Retrieve<string>(cacheKey);
                }

                // The setting is written here but never read back; the value returned and cached
                // is always the freshly fetched path.
                var p = MPiTunesUtilities.GetLocationOfITunesMediaLibraryDirectory();

                if ( !string.IsNullOrEmpty(Settings.Default.MediaTransferDirectory) )
                {

                    // With a stored setting, a second fetch and a save happen only when the
                    // fetched path ends in XML, compared case-insensitively.
                    if ( p.ToUpper().EndsWith("XML") )
                    {

                        p = MPiTunesUtilities.GetLocationOfITunesMediaLibraryDirectory();

                        Settings.Default.MediaTransferDirectory = p;
                        Settings.Default.Save();
                    }
                }
                else
                {
                    Settings.Default.MediaTransferDirectory = p;
                    Settings.Default.Save();
                }
                // A null path is not cached, so the next access queries again.
                if ( p == null )
                {
                    throw new Exception("No destination directory was found");
                }
                this.Cache.Store(cacheKey, p);
                return p;
            }
        }

        public IITPlaylist ItunesPlaylistLookup(string playlistName)
        {
            // Only playlists that are found get cached; a missing name returns null and is looked
            // up again on every call.
            if(!_itunesPlaylistLookup.ContainsKey(playlistName))
            {
                var playlist = MPiTunesUtilities.ITunesApplication.LibrarySource.Playlists[playlistName];
                if(playlist != null)
                {
                    _itunesPlaylistLookup.Add(playlistName, playlist);
                }
            }
            return !_itunesPlaylistLookup.ContainsKey(playlistName) ? null : _itunesPlaylistLookup[playlistName];
        }

        public List<string> ItunesTrackCollectionLookup(string playlistName)
        {
            if(!_itunesTrackCollectionLookup.ContainsKey(playlistName))
            {
                var trackHashTable = new List<string>();
                var playlist = ItunesPlaylistLookup(playlistName);
                // Expects the playlist to exist, and walks its tracks from index 1 up to and
                // including Count.
                for(var j = 1; j <= playlist.Tracks.Count; ++j)
                {
                    var track = playlist.Tracks[j];
                    object obj = track;
                    MPiTunesUtilities.ITunesApplication.GetITObjectPersistentIDs(ref obj, out var highId, out var lowId);
                    // Each entry is the text of the low persistent ID followed directly by the
                    // high one, with no separator; the list is built once per playlist name and
                    // then reused.
                    trackHashTable.Add(lowId.ToString() + highId.ToString());
                }
                _itunesTrackCollectionLookup.Add(playlistName, trackHashTable);
            }
            return _itunesTrackCollectionLookup[playlistName];
        }
    }
}
