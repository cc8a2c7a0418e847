// Stand-in for Vlc.DotNet's core types (a media, its states and the player's events), a wrapper of
// the VLC player library, which can't be had here.
using System;

namespace Vlc.DotNet.Core.Interops.Signatures
{
    public enum MediaStates
    {
        NothingSpecial,
        Opening,
        Buffering,
        Playing,
        Paused,
        Stopped,
        Ended,
        Error
    }
}

namespace Vlc.DotNet.Core
{
    using Vlc.DotNet.Core.Interops.Signatures;

    public class VlcMediaStateChangedEventArgs : EventArgs
    {
        public VlcMediaStateChangedEventArgs(MediaStates state)
        {
            State = state;
        }

        public MediaStates State { get; }
    }

    public class VlcMediaPlayerPositionChangedEventArgs : EventArgs
    {
        public VlcMediaPlayerPositionChangedEventArgs(float newPosition)
        {
            NewPosition = newPosition;
        }

        public float NewPosition { get; }
    }

    public class VlcMediaPlayerEndReachedEventArgs : EventArgs
    {
    }

    /// <summary>A media loaded in the player; its state changes are told through StateChanged.</summary>
    public class VlcMedia
    {
        internal VlcMedia(Uri mrl)
        {
            Mrl = mrl;
        }

        public Uri Mrl { get; }
        public MediaStates State { get; private set; } = MediaStates.NothingSpecial;

        public event EventHandler<VlcMediaStateChangedEventArgs> StateChanged;

        internal void SetState(MediaStates state)
        {
            if (State == state) return;
            State = state;
            StateChanged?.Invoke(this, new VlcMediaStateChangedEventArgs(state));
        }
    }

    public interface IAudioManagement
    {
        bool IsMute { get; set; }
    }
}
