/*
 * Provides the shared queueing and display logic for file-system and media actions. The static Add
 * helpers build concrete subclasses and pass them to QueueAction, which routes the three import
 * types to ITunesImportQueue and every other type to OperationQueue, then starts a task to drain
 * that queue. Each drain loop admits one consumer per queue at a time, dequeues in arrival order,
 * records the action in ActionHistory, and runs its StartAction inside a status block showing
 * BusyStatusMessage. cancelAll sets a shared flag, empties both queues and cancels the running
 * actions. Subclasses override the virtual source, target and Cancel members, from which the
 * display properties build the text, colour and image for the transfer details view.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;
using System.Windows;
using Selmelin;
using System.Threading.Tasks;
using System.Text;

namespace iExplorer.Actions
{
    /// <summary>
    /// Base class for all iExplorer file system actions.
    /// </summary>
    internal class IEAction
    {
        /// <summary>
        /// Fixed per action by the constructor. QueueAction uses it to choose a queue, and
        /// ActionNameString and DisplayTypeString map it to labels; a type missing from those
        /// switches gets an empty verb or a null label.
        /// </summary>
        public enum IEActionType
        {
            Copy,
            Move,
            MakeAlias,
            Delete,
            NewFolder,
            Rename,
            ThumbnailRequest,
            CopyFileInternal,
            DeleteInternal,
            CopyPhoto,
            iTunesTrackCopy,
            iTunesTrackImport,
            iTunesTrackApplyMetaData,
            iTunesTrackSetRatingAndPlayCount,
            iTunesPlaylistImport,
            iTunesEnqueuePlaylistActions,
            WriteStream,
            Unknown
        };
        #region Action Queueing, executing, etc.

        // static action queue -- all iExplorer actions get enqueued here and run in the order they arrive
        static Queue<IEAction> OperationQueue = new Queue<IEAction>();
        static Queue<IEAction> ThumbnailQueue = new Queue<IEAction>();

        // static action queue -- all iTunes import actions get enqueued here and run in the order they arrive
        static Queue<IEAction> ITunesImportQueue = new Queue<IEAction>();

        /// <summary>
        /// Each action dequeued from OperationQueue or ITunesImportQueue is appended here under
        /// that queue's lock, in execution order; items taken from ThumbnailQueue are not recorded.
        /// </summary>
        public static List<IEAction> ActionHistory = new List<IEAction>();

        /// <summary>
        /// Set by cancelAll so both consumer loops stop dequeuing. It is cleared again by the next
        /// QueueAction, so queuing after a cancel resumes normal draining.
        /// </summary>
        static bool _cancelAllPressed = false;

        // whether or not to keep checking the operation queue for new actions to run
        static bool b_runITunesQueueIsRunning = false;
        /// <summary>
        /// True while a RunQueue consumer owns OperationQueue. It is claimed and released under the
        /// OperationQueue lock, so the extra tasks started by QueueAction see it set and return
        /// without doing anything.
        /// </summary>
        static bool b_runQueueIsRunning = false;

        /// <summary>
        /// The action each consumer is running, kept so cancelAll can call its Cancel; the import
        /// consumer keeps its own action in the next field.
        /// </summary>
        static IEAction _activeIEAction = null;
        static IEAction _activeITunesIEAction = null;

        /// <summary>
        /// enqueue an action and update the user
        /// </summary>
        /// <param name="updateDetailsNow">
        /// when first pressing the copy button it is still important to let the user know about the task
        /// by setting the status block, while the copy part is preparing we do no want to be updating the
        /// text all the time and confusing the UI so the updatingDetailsNow will be passed as false
        /// </param>
        protected static void QueueAction(IEAction act, bool updateDetailsNow = true)
        {
            // Any new enqueue clears an earlier cancel; otherwise the consumer would still see the
            // flag set and stop without running the new action.
            _cancelAllPressed = false;
            // Only these three types use the import queue, so imports drain on their own consumer
            // beside file operations instead of waiting behind them; iTunesTrackCopy and
            // iTunesEnqueuePlaylistActions go to OperationQueue.
            if (act.Type == IEActionType.iTunesTrackImport || act.Type == IEActionType.iTunesTrackApplyMetaData || act.Type == IEActionType.iTunesPlaylistImport)
            {
                lock (ITunesImportQueue) ITunesImportQueue.Enqueue(act);

                // Passing false defers the details refresh; the consumer refreshes it anyway once
                // the action runs.
                if (updateDetailsNow == true)
                {
                    IETransferDetailsControl.UpdateAllInstances();
                }

                // A task is started for every enqueue. If a consumer is already draining, the new
                // task finds the running flag set and returns at once.
                Task TransferTask = new Task(() => RunITunesQueue());
                TransferTask.Start();
            }
            else
            {
                lock (OperationQueue) OperationQueue.Enqueue(act);

                if (updateDetailsNow == true)
                {
                    IETransferDetailsControl.UpdateAllInstances();
                }

                // Same one-task-per-enqueue pattern for OperationQueue; RunQueue decides whether
                // this task becomes the consumer.
                Task TransferTask = new Task(() => RunQueue());
                TransferTask.Start();
            }
            
        }

        /// <summary>
        /// enqueue an action and update the user
        /// </summary>
        /// <param name="updateDetailsNow">
        /// when first pressing the copy button it is still important to let the user know about the task
        /// by setting the status block, while the copy part is preparing we do no want to be updating the
        /// text all the time and confusing the UI so the updatingDetailsNow will be passed as false
        /// </param>
        public void QueueAction(bool updateDetailsNow = false)
        {
            // Defaults updateDetailsNow to false, unlike the static overload and Enqueue, so
            // queuing many actions this way does not refresh the details view for each one.
            IEAction.QueueAction(this, updateDetailsNow);
        }

        /// <summary>
        /// a task to consume the actions added to the iTunes import queue. Each action is run as soon as possible,
        /// in the order it was added.
        /// </summary>
        static void RunITunesQueue()
        {
            // Any exception escaping an action is logged and clears the running flag, so the next
            // QueueAction can start a fresh consumer; items still queued wait until then.
            try
            {
                // The check and the set of the running flag are one atomic step under the queue
                // lock, so only one task started together can pass it.
                bool startConsumer = false;
                lock (ITunesImportQueue)
                {
                    if (b_runITunesQueueIsRunning == false)
                    {
                        b_runITunesQueueIsRunning = true;
                        startConsumer = true;
                    }
                }
                if (startConsumer)
                {

                    // (the bottom bar has no cancel button: queued work is cancelled from its task)
                
                    while (b_runITunesQueueIsRunning == true)
                    {
                        IEAction act = null;

                        lock (ITunesImportQueue)
                        {
                            // When the queue is empty or cancel is set, the flag is cleared inside
                            // the same lock that producers take to enqueue. An action queued
                            // afterwards therefore starts a task that can claim the queue again,
                            // and none is stranded.
                            if (ITunesImportQueue.Count > 0 && _cancelAllPressed == false)
                            {
                                act = ITunesImportQueue.Dequeue();
                                // Recorded at dequeue time, before it runs, so the history also
                                // lists an action that later fails.
                                ActionHistory.Add(act);
                            }
                            else
                            {
                                b_runITunesQueueIsRunning = false;
                            }
                        }

                        if (act != null)
                        {
                            // Published before running so cancelAll can reach it while StartAction
                            // is in progress.
                            _activeITunesIEAction = act;

                            act.b_isExecuting = true;
                            act._dateExecuted = DateTime.Now;

                            string busyStatus = act.BusyStatusMessage;
                            // The status block runs the callback before returning, so each import
                            // finishes before the loop dequeues the next.
                            MPStatusManager.SimpleStatusBlock(busyStatus, () =>
                            {
                                IETransferDetailsControl.UpdateAllInstances();
                                act.StartAction();

                                act.b_isExecuting = false;
                                act.b_isFinished = true;

                                // Cleared after completion so a later cancelAll does not call
                                // Cancel on an action that has already finished.
                                _activeITunesIEAction = null;
                            });
                            // Refreshes the details view once more so the finished state shows.
                            IETransferDetailsControl.UpdateAllInstances();
                        }
                    }

                    // (the bottom bar has no cancel button: queued work is cancelled from its task)
                }
            }
            catch (Exception ex)
            {
                // Clearing the flag outside the lock lets a later enqueue start a new consumer
                // after a crash.
                TorriVo.LogViewer.LogEvent(0, "Caught exception in the RunITunesQueue Task: " + ex.ToString());
                b_runITunesQueueIsRunning = false;
            }
        }

        /// <summary>
        /// a task to consume the actions added to the operation queue. Each action is run as soon as possible,
        /// in the order it was added.
        /// </summary>
        static void RunQueue()
        {
            try
            {

                // Same claim-under-lock step as RunITunesQueue: only the task that flips the flag
                // from false to true becomes the consumer.
                bool startConsumer = false;
                lock (OperationQueue)
                {
                    if (b_runQueueIsRunning == false)
                    {
                        b_runQueueIsRunning = true;
                        startConsumer = true;
                    }
                }
                if (startConsumer)
                {
                    // The count of limited transfers restarts each time a new consumer claims the
                    // queue. The unregistered limit and the register prompt after the loop
                    // therefore apply to one uninterrupted draining run.
                    _currentMediaTrackTransfers = 0;

                    // (the bottom bar has no cancel button: queued work is cancelled from its task)

                    while (b_runQueueIsRunning == true)
                    {
                        IEAction act = null;

                        lock (OperationQueue)
                        {
                            // OperationQueue takes priority; the second branch is reached only
                            // when it is empty or cancel is set.
                            if (OperationQueue.Count > 0 && _cancelAllPressed == false)
                            {
                                act = OperationQueue.Dequeue();
                                // Only OperationQueue items are recorded in the history.
                                ActionHistory.Add(act);
                            }
                            else if (ThumbnailQueue.Count > 0) // no longer used -- now the thumbnailer gets its own dedicated operation queue loading thing
                            {
                                act = ThumbnailQueue.Dequeue();
                            }
                            else
                            {
                                b_runQueueIsRunning = false;
                            }
                        }

                        if (act != null)
                        {
                            // Marked executing before the status block so the details view shows
                            // it as active.
                            act.b_isExecuting = true;
                            _activeIEAction = act;
                            act._dateExecuted = DateTime.Now;

                            // perform on thread
                            string busyStatus = act.BusyStatusMessage;
                            // Runs synchronously inside the status block, as in the import loop,
                            // so file operations execute strictly one after another.
                            MPStatusManager.SimpleStatusBlock(busyStatus, () =>
                            {
                                act.StartAction();

                                act.b_isExecuting = false;
                                act.b_isFinished = true;
                                _activeIEAction = act;
                            });
                            IETransferDetailsControl.UpdateAllInstances();

                            // While unregistered, a run counts limited transfers. Each media-track
                            // action adds one, and when the count reaches ten the rest of the
                            // queue is cleared; a playlist, media-root or photo action adds one
                            // and clears the queue at once. Example: twelve single-track copies
                            // are queued; after the tenth the count is 10, the queue is emptied,
                            // and tracks eleven and twelve never run.
                            if (RegistrationManager.AppIsNotRegistered)
                            {
                                // Only SourceFSI or the first entry of SourceFSIs is inspected, so
                                // a mixed list is classed by its first item.
                                if ((act.SourceFSI != null && act.SourceFSI.FSIType == FSItemType.MediaTrack) || (act.SourceFSIs != null && act.SourceFSIs.Count > 0 && act.SourceFSIs[0].FSIType == FSItemType.MediaTrack))
                                {
                                    _currentMediaTrackTransfers++;
                                }

                                if (_currentMediaTrackTransfers >= 10) // stop all future transfers once the user has transferred 10 songs
                                {
                                    // destrooy queue
                                    OperationQueue.Clear();
                                }

                                // A playlist or the media root counts as one transfer but ends the
                                // run, leaving only the action just completed.
                                if ((act.SourceFSI != null && (act.SourceFSI.FSIType == FSItemType.MediaPlaylist || act.SourceFSI.FSIType == FSItemType.MediaRoot)) ||
                                    (act.SourceFSIs != null && act.SourceFSIs.Count > 0 && (act.SourceFSIs[0].FSIType == FSItemType.MediaPlaylist || act.SourceFSIs[0].FSIType == FSItemType.MediaRoot)))
                                {
                                    _currentMediaTrackTransfers++;
                                    OperationQueue.Clear();
                                }

                                // Photos get the same treatment: one photo action, then the queue
                                // is emptied.
                                if ((act.SourceFSI != null && act.SourceFSI.FSIType == FSItemType.Photo) || (act.SourceFSIs != null && act.SourceFSIs.Count > 0 && act.SourceFSIs[0].FSIType == FSItemType.Photo))
                                {
                                    _currentMediaTrackTransfers++;
                                    OperationQueue.Clear();
                                }
                            }
                        }
                    }

                    // (the bottom bar has no cancel button: queued work is cancelled from its task)

                    // if user has exceeded transfer limit
                    // show register dialog
                    if (RegistrationManager.AppIsNotRegistered && _currentMediaTrackTransfers > 0)
                    {
                        // Any counted transfer in an unregistered run leads to the register dialog
                        // when the loop ends, whether or not a limit was reached. A main window is
                        // shown first if none is active, because its dispatcher hosts the dialog.
                        if (IEMainWindow.ActiveWindow == null)
                        {
                            IEMainWindow.ShowAnyWindow();
                        }

                        // This code runs on a worker task, and WPF windows must be created on the
                        // UI thread, so the dialog is shown through the window's dispatcher;
                        // Invoke blocks this task until the delegate returns.
                        IEMainWindow.ActiveWindow.Dispatcher.Invoke((Action)delegate()
                        {
                            IERegisterWindowDialog.Show(true);
                        });
                    }
                }
            }
            catch (Exception ex)
            {
                // As in the import loop, clearing the flag lets a later enqueue start a new
                // consumer.
                TorriVo.LogViewer.LogEvent(0, "Caught exception in the RunQueue Task: " + ex.ToString());
                b_runQueueIsRunning = false;
            }
        }

        /// <summary>
        /// Called by the consumer loops inside the status block. The base does nothing, so a
        /// subclass without an override is marked finished at once.
        /// </summary>
        public virtual void StartAction()
        {
        }
        #endregion

        #region Static Action type-specific queueing

        #region File Transfer Action adding (Copy, Move, etc)

        /// <summary>
        /// These Add helpers only build the subclass and call the static QueueAction with
        /// updateDetailsNow true; the work itself happens later on the consumer task.
        /// </summary>
        public static void AddCopyActionWithSourceArray(List<IEFileSystemItem> srcArray, IEFileSystemItem targetParentFSI)
        {
            IEAction act = new IEActionCopy(srcArray, targetParentFSI);
            QueueAction(act);
        }

        public static void AddCopyActionWithSourceFSI(IEFileSystemItem srcFSI, IEFileSystemItem targetParentFSI)
        {
            IEAction act = new IEActionCopy(srcFSI, targetParentFSI);
            QueueAction(act);
        }

        public static void AddCopyPhotoActionWithSourceFSI(IEFSIPhoto srcFSI, IELocalFSI targetParentFSI)
        {
            IEAction act = new IEActionPhotoCopy(srcFSI, targetParentFSI);
            QueueAction(act);
        }

        public static void AddNewFolderActionWithName(string newFolderName, IEFileSystemItem targetParentFSI)
        {
            IEAction act = new IEActionNewFolder(newFolderName, targetParentFSI, false);
            QueueAction(act);
        }

        /// <summary>
        /// Asks for confirmation unless App.IsSilentMode is set. The dialog's default button is
        /// Cancel, so only an explicit OK queues the delete.
        /// </summary>
        public static void AddDeleteActionWithSourceArray(List<IEFileSystemItem> srcArray)
        {
            MessageBoxResult result = MessageBoxResult.None;
            if (App.IsSilentMode)
                result = MessageBoxResult.OK;
            else
            {
                // One item is named by its FullPath in quotes; otherwise the count is used, for
                // example "these 3 items", or "these 0 items" for an empty list.
                String itemPlural = ""; if (srcArray.Count == 1) { itemPlural = String.Format("\"{0}\"", srcArray[0].FullPath); } else { itemPlural = String.Format("these {0} items", srcArray.Count); }
                result = MessageBox.Show(String.Format("Are you sure you want to permanently delete {0}?  You will not be able to undo this action.", itemPlural),
                    "Delete?", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation, MessageBoxResult.Cancel);
            }
            if (result == MessageBoxResult.OK)
            {
                IEAction act = new IEActionDelete(srcArray);
                QueueAction(act);
            }
        }

        /// <summary>
        /// Unlike the list version, this queues the delete without asking.
        /// </summary>
        public static void AddDeleteActionWithSourceFSI(IEFileSystemItem srcFSI)
        {
            IEAction act = new IEActionDelete(srcFSI);
            QueueAction(act);
        }

        public static void AddRenameActionWithSourceFSI(IEFileSystemItem srcFSI, String newName)
        {
            IEAction act = new IEActionRename(newName, srcFSI);
            QueueAction(act);
        }

        public static void AddMoveActionWithSourceArray(List<IEFileSystemItem> srcArray, IEFileSystemItem targetParentFSI)
        {
            IEAction act = new IEActionMove(srcArray, targetParentFSI);
            QueueAction(act);
        }

        public static void AddMoveActionWithSourceFSI(IEFileSystemItem srcFSI, IEFileSystemItem targetParentFSI)
        {
            IEAction act = new IEActionMove(srcFSI, targetParentFSI);
            QueueAction(act);
        }

        public static void AddNewAliasActionWithTargetParentFSI(IEFileSystemItem targetParentFSI, IEFileSystemItem aliasTarget)
        {
            IEAction act = new IEActionMakeAlias(targetParentFSI, aliasTarget);
            QueueAction(act);
        }

        /// <summary>
        /// Maps a transfer type to an action. MakeAlias uses only srcArray[0], so it needs a
        /// non-empty list and ignores the rest. CreateBookmark adds the items as children directly
        /// on the calling thread without queuing. A tat value not listed does nothing.
        /// </summary>
        public static void AddTransferActionWithSourceArray(List<IEFileSystemItem> srcArray, IEFileSystemItem targetParentFSI, IETransferActionType tat)
        {
            switch (tat)
            {
                case IETransferActionType.Copy:
                    IEAction act = new IEActionCopy(srcArray, targetParentFSI);
                    QueueAction(act);
                    break;
                case IETransferActionType.MakeAlias:
                    IEAction act2 = new IEActionMakeAlias(targetParentFSI, srcArray[0]);
                    QueueAction(act2);
                    break;
                case IETransferActionType.Move:
                    IEAction act3 = new IEActionMove(srcArray, targetParentFSI);
                    QueueAction(act3);
                    break;
                case IETransferActionType.CreateBookmark:
                    foreach (IEFileSystemItem item in srcArray)
                    {
                        targetParentFSI.AddChildNode(item);
                    }
                    break;
            }
        }

        /// <summary>
        /// Queues one copy action per media track and, when playlists are given, one trailing
        /// action that adds tracks to playlists. tracks must not be null, because the copy loop
        /// iterates it unguarded. An auto-recover call first resets the shared recover statistics.
        /// </summary>
        public static void AddITunesTransferActionsForTracks(bool isAutoRecover, List<IEFileSystemItem> tracks, List<IEFileSystemItem> playlists = null)
        {
            // autorecover tracks manually

            if (isAutoRecover == true)
            {
                ResetAutoRecoverCountStats();
            }

            // The dependency step runs only when both lists are given. It reads
            // establishTrackToPLaylists[0], so tracks must then be non-empty.
            if (tracks != null && playlists != null) // we only need to establish track to playlist -- will never have playlists to be established without a bunch of tracks coming
            {
                List<MPMediaTrack> establishTrackToPLaylists = new List<MPMediaTrack>();
                List<MPMediaPlaylist> allPlaylists = new List<MPMediaPlaylist>();
                // This foreach casts every element to IEFSIMediaTrack, and the next one casts to
                // IEFSIMediaPlaylist. Here the lists must hold only those types, unlike the later
                // loops that filter by FSIType.
                foreach (IEFSIMediaTrack track in tracks)
                {
                    establishTrackToPLaylists.Add(track.Track);
                }

                foreach (IEFSIMediaPlaylist playlist in playlists)
                {
                    allPlaylists.Add(playlist.Playlist);
                }
                    
                // batch update playlists
                IEDeviceMediaCollection col = establishTrackToPLaylists[0].parentDDM.MediaCollection;
                // Uses the collection of the first track's device for all tracks and playlists in
                // one batch call.
                col.EstablishTrackToPlaylistDependencies(establishTrackToPLaylists, allPlaylists);

            }

            // go through tracks and set up actions
            foreach (IEFileSystemItem fsi in tracks)
            {

                if (fsi.FSIType == FSItemType.MediaTrack)
                {
                    IEFSIMediaTrack track = (IEFSIMediaTrack)fsi;

                    IEActionCopyTrack act = new IEActionCopyTrack(track, true, isAutoRecover, true);
                    // A track is skipped only when DoNotRecopyDuplicates is on and existsIniTunes
                    // is true; with the setting off, every media track is queued even if already
                    // present.
                    if (iExplorer.Properties.Settings.Default.DoNotRecopyDuplicates == false || track.Track.existsIniTunes == false)
                    {
                        // Counts only the copies actually queued.
                        totaliTunesAutoTransferActions++;

                        // The instance overload passes updateDetailsNow as false, so queuing many
                        // tracks does not refresh the details view for each one.
                        act.QueueAction();
                    }
                }
            }

            // The total is kept only for auto-recover runs; a manual transfer leaves it at zero.
            if (isAutoRecover == false)
                totaliTunesAutoTransferActions = 0;

            // Each playlist's children are loaded if needed, then one add-to-playlist action is
            // built per child track. All of them are wrapped in a single
            // IEActionEnqueueITunesPlaylist queued after the track copies.
            if (playlists != null)
            {
                List<IEActionAddTrackToPlaylist> enqueueActions = new List<IEActionAddTrackToPlaylist>();
                foreach (IEFileSystemItem f in playlists)
                {
                    if (f.FSIType == FSItemType.MediaPlaylist)
                    {
                        IEFSIMediaPlaylist playlist = (IEFSIMediaPlaylist)f;
                        playlist.LoadChildrenIfNeeded();
                        // The iteration casts each child to IEFSIMediaTrack, so a playlist's
                        // children must all be tracks.
                        foreach (IEFSIMediaTrack track in playlist.Children)
                        {
                            IEActionAddTrackToPlaylist addTrackAct = new IEActionAddTrackToPlaylist(track, playlist.Playlist.name);
                            enqueueActions.Add(addTrackAct);
                        }
                    }
                }

                IEActionEnqueueITunesPlaylist enqueuePlaylistAct = new IEActionEnqueueITunesPlaylist(enqueueActions);
                enqueuePlaylistAct.QueueAction();
            }
        }

        /// <summary>
        /// Zeroes the planned and completed counters and every per-kind transferred count before an
        /// auto-recover run starts counting again.
        /// </summary>
        private static void ResetAutoRecoverCountStats()
        {
            totaliTunesAutoTransferActions = 0;
            iTunesAutoTransferActionsCompleted = 0;

            iTunesRecoverTransferredCounts.transferredSongs = 0;
            iTunesRecoverTransferredCounts.transferredMovies = 0;
            iTunesRecoverTransferredCounts.transferredTvShows = 0;
            iTunesRecoverTransferredCounts.transferredPodcasts = 0;
            iTunesRecoverTransferredCounts.transferredMusicVideos = 0;
            iTunesRecoverTransferredCounts.transferredRingtones = 0;
            iTunesRecoverTransferredCounts.transferredVoiceMemos = 0;
            iTunesRecoverTransferredCounts.transferrediTunesU = 0;
        }

        #endregion

        #region Thumbnail Request stuff

        /// <summary>
        /// ThumbnailRequest is not an import type, so requests go to OperationQueue and wait behind
        /// any queued file transfers.
        /// </summary>
        public static void AddThumbnailRequests(List<IEFileSystemItem> srcArray)
        {
            IEAction act = new IEActionThumbnailRequest(srcArray);
            QueueAction(act);
        }

        public static void AddThumbnailRequest(IEFileSystemItem fsi)
        {
            IEAction act = new IEActionThumbnailRequest(fsi);
            QueueAction(act);
        }

        public static void RemoveThumbnailRequests(List<IEFileSystemItem> srcArray)
        {
        }

        public static void RemoveThumbnailRequest(IEFileSystemItem fsi)
        {
        }

        public static void CancelAllThumbnailRequests()
        {
        }

        #endregion
        #endregion

        #region Action-type-agnostic methods

        // it is best to have this here so we dont have to cast each action to the appropriate type
        public IEActionType Type { get { return _type; } }

        public DateTime dateExecuted { get { return _dateExecuted; } }

        // it is best to have this here so we dont have to cast each action to the appropriate type
        public String displayPath { get { return "Display Path"; } }

        /// <summary>
        /// The enum member name as written, for example "CopyFileInternal".
        /// </summary>
        public String DisplayType { get { return Type.ToString(); } }

        public String DisplayTime{ get { return "DisplayTime"; } }

        List<IEAction> _subActions;
        /// <summary>
        /// Created on first read, so it is never null. IEActionCopy appends each folder and file
        /// step here so that its Cancel can reach them.
        /// </summary>
        public List<IEAction> SubActions
        {
            get
            {
                if (_subActions == null) { _subActions = new List<IEAction>(); }
                return _subActions;
            }
        }

        static List<IEAction> _allActions = new List<IEAction>();
        public static List<IEAction> AllActions
        {
            get { return _allActions; }
        }

        /// <summary>
        /// The base only writes to the console. An action that does not override it keeps running
        /// when cancelAll calls it.
        /// </summary>
        public virtual void Cancel()
        {
            Console.WriteLine(String.Format("Cancel not implemented for {0}", this.ToString()));
        }

        /// <summary>
        /// The flag is set before the queues are emptied, so a consumer checking between the two
        /// steps already stops. The running action of each consumer is then asked to cancel. The
        /// flag stays set until the next QueueAction.
        /// </summary>
        public static void cancelAll()
        {
            _cancelAllPressed = true;
            lock (OperationQueue) OperationQueue.Clear();
            lock (ITunesImportQueue) ITunesImportQueue.Clear();

            if (_activeIEAction != null)
            {
                _activeIEAction.Cancel();
                _activeIEAction = null;
            }

            if (_activeITunesIEAction != null)
            {
                _activeITunesIEAction.Cancel();
                _activeITunesIEAction = null;
            }
        }

        public bool canUndo
        {
            get
            {
                return true;
            }
        }

        public static bool CanUndo()
        {
            return true;
        }

        /// <summary>
        /// Read once by the consumer before the status block starts, so the text shown is fixed for
        /// the whole run of the action.
        /// </summary>
        public virtual String BusyStatusMessage
        {
            get
            {
                return "Loading...";
            }
        }

        /// <summary>
        /// Same as the static QueueAction with updateDetailsNow true, so the details view refreshes
        /// immediately.
        /// </summary>
        public void Enqueue()
        {
            IEAction.QueueAction(this);
        }

        /// <summary>
        /// Gives the verb for DisplayPathTextBlock: the -ing form while executing, the past tense
        /// otherwise. For example, Move gives "Moving" then "Moved". Types without a case, such as
        /// ThumbnailRequest or WriteStream, give an empty string, so the built line then starts
        /// with a space.
        /// </summary>
        private String ActionNameString(bool isActive)
        {
            String s = null;

            switch (Type)
            {
                case IEActionType.Copy:
                case IEActionType.CopyFileInternal:
                case IEActionType.iTunesTrackCopy:
                    // copying
                    if (isActive)
                    {
                        s = "Copying";
                    }
                    else
                    {
                        s = "Copied";
                    }
                    break;
                case IEActionType.Move:
                    // moving
                    if (isActive)
                    {
                        s = "Moving";
                    }
                    else
                    {
                        s = "Moved";
                    }
                    break;

                case IEActionType.Delete:
                case IEActionType.DeleteInternal:
                    // deleting
                    if (isActive)
                    {
                        s = "Deleting";
                    }
                    else
                    {
                        s = "Deleted";
                    }
                    break;
                case IEActionType.NewFolder:
                    // new folder
                    if (isActive)
                    {
                        s = "Creating New Folder";
                    }
                    else
                    {
                        s = "Created New Folder";
                    }
                    break;

                case IEActionType.Rename:
                    // rename
                    if (isActive)
                    {
                        s = "Renaming";
                    }
                    else
                    {
                        s = "Renamed";
                    }
                    break;
                case IEActionType.MakeAlias:
                    // mkalias
                    if (isActive)
                    {
                        s = "Creating Alias";
                    }
                    else
                    {
                        s = "Created Alias";
                    }
                    break;
                case IEActionType.iTunesTrackImport:
                case IEActionType.iTunesPlaylistImport:
                    // import
                    if (isActive)
                    {
                        s = "Importing";
                    }
                    else
                    {
                        s = "Imported";
                    }
                    break;
                default:
                    s = "";
                    break;
            }
            return s;
        }

        /// <summary>
        /// Null for subactions so they show no type label. It is also null for the import,
        /// track-copy and thumbnail types, which have no case here.
        /// </summary>
        public String DisplayTypeString
        {
            get
            {
                if (b_isSubaction == true)
                    return null;

                switch (Type)
                {
                    case IEActionType.Copy:
                        return "Copy";
                    case IEActionType.CopyFileInternal:
                        return "Copy File";
                    case IEActionType.Delete:
                        return "Delete";
                    case IEActionType.DeleteInternal:
                        return "Delete File";
                    case IEActionType.Move:
                        return "Move";
                    case IEActionType.NewFolder:
                        return "New Folder";
                    case IEActionType.Rename:
                        return "Rename";
                    case IEActionType.WriteStream:
                        return "Copy External";
                }
                return null;
            }
        }

        /// <summary>
        /// Subactions use dark grey (50, 50, 50) against black for top-level actions.
        /// </summary>
        public Color DisplayTextColor
        {
            get
            {
                if (b_isSubaction == true)
                    return Color.FromRgb(50, 50, 50);

                return Color.FromRgb(0, 0, 0);
            }
        }

        /// <summary>
        /// Builds the details line from the virtual properties: an indent for subactions, the verb,
        /// each source name with all but the last followed by a line break, then newName, then " to
        /// " and the target's RelativePath. SourceFSIs come before SourceFSI when both are set.
        /// Example: a finished Copy of a.txt and b.txt into a target with RelativePath /Docs gives
        /// "Copied a.txt", a line break, then "b.txt to /Docs".
        /// </summary>
        public virtual String DisplayPathTextBlock
        {
            get
            {
                StringBuilder theString = new StringBuilder();
                if (b_isSubaction == true)
                {
                    theString.AppendFormat("           ");
                }
                theString.AppendFormat("{0} ", ActionNameString(b_isExecuting));
                List<IEFileSystemItem> fsiArray = new List<IEFileSystemItem>();
                if (SourceFSIs != null)
                    fsiArray.AddRange(SourceFSIs);
                if (SourceFSI != null)
                    fsiArray.Add(SourceFSI);

                int i = 0;
                foreach (IEFileSystemItem srcFSI in fsiArray)
                {
                    if (i == (fsiArray.Count - 1))
                    {
                        theString.Append(srcFSI.DisplayName);
                    }
                    else
                    {
                        theString.AppendLine(srcFSI.DisplayName);
                    }
                    i++;
                }
                if (newName != null)
                    theString.Append(newName);

                if (TargetParentFSI != null)
                    theString.AppendFormat(String.Format(" to {0}", TargetParentFSI.RelativePath));

                return theString.ToString();
            }
        }

        ImageSource _displayImage;
        /// <summary>
        /// The bitmap is built once, on first read, from a relative pack URI under Images/Details
        /// View. It stays null when no file name was given.
        /// </summary>
        public virtual ImageSource DisplayImage
        {
            get 
            {
                if (_displayImage == null && _displayImageFileName != null)
                {
                    _displayImage = new System.Windows.Media.Imaging.BitmapImage(new Uri(String.Format("/iExplorer;component/Images/Details View/{0}", _displayImageFileName), UriKind.Relative));
                }

                return _displayImage; 
            }
        }

        public readonly String _displayImageFileName;
        private readonly IEActionType _type;              // action type
        protected DateTime _dateExecuted;   // the time the action was executed

        /// <summary>
        /// These flags are written by the consumer loops and by subclasses; b_didFinishSuccessfully
        /// is left false here and set only by subclasses.
        /// </summary>
        public bool b_isExecuting;
        public bool b_isFinished;
        public bool b_didFinishSuccessfully;

        public String DateExecutedString
        {
            get
            {
                return _dateExecuted.ToString();
            }
        }

        /// <summary>
        /// Type and image name are fixed at construction; every action starts neither executing nor
        /// finished.
        /// </summary>
        public IEAction(IEActionType actionType, String displayImageFileName)
        {
            _displayImageFileName = displayImageFileName;
            _type = actionType;
            b_isFinished = false;
            b_isExecuting = false;
            b_didFinishSuccessfully = false;
        }

        #region virtual properties

        /// <summary>
        /// Subclasses override only the members that apply. DisplayPathTextBlock and the
        /// unregistered-limit checks in RunQueue treat null as absent.
        /// </summary>
        public virtual List<IEFileSystemItem> SourceFSIs
        {
            get
            {
                return null;
            }
        }

        public virtual IEFileSystemItem SourceFSI
        {
            get
            {
                return null;
            }
        }

        public virtual String newName
        {
            get
            {
                return null;
            }
        }

        public virtual IEFileSystemItem TargetParentFSI
        {
            get
            {
                return null;
            }
        }

        public virtual String TargetName
        {
            get
            {
                return null;
            }
        }
        #endregion virtual properties

        #endregion
        /// <summary>
        /// Set by step actions such as IEActionCopyInternal. It hides the type label, greys the
        /// text and indents the details line.
        /// </summary>
        protected bool b_isSubaction;

        /// <summary>
        /// Shared by all actions for auto-recover reporting; ResetAutoRecoverCountStats zeroes them
        /// at the start of an auto-recover batch.
        /// </summary>
        protected static iTunesRecoverResults iTunesRecoverTransferredCounts = new iTunesRecoverResults();
        protected static int iTunesAutoTransferActionsCompleted = 0;
        protected static int totaliTunesAutoTransferActions = 0;

        /// <summary>
        /// Touched only by the RunQueue consumer, which resets it when it claims the queue.
        /// </summary>
        private static int _currentMediaTrackTransfers = 0;
    }

}
