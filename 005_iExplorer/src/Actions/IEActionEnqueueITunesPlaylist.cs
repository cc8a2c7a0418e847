using System.Collections.Generic;

namespace iExplorer.Actions
{
    /// <summary>
    /// Queues a batch of add-to-playlist actions without running them itself.
    /// </summary>
    internal class IEActionEnqueueITunesPlaylist : IEAction
    {
        private List<IEActionAddTrackToPlaylist> _actionsToEnqueue = null;

        public IEActionEnqueueITunesPlaylist(List<IEActionAddTrackToPlaylist> trackToPlaylistActions) : base(IEActionType.iTunesEnqueuePlaylistActions, null)
        {
            _actionsToEnqueue = trackToPlaylistActions;
        }

        public override void StartAction()
        {
            foreach (IEActionAddTrackToPlaylist action in _actionsToEnqueue)
            {
                // When we queue an action through this method, it ignores the "async" param - which is fine here becuase we always want this to exe in the bg.
                action.QueueAction(false);
            }
        }      
    }
}
