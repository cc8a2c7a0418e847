// Stand-in for Vlc.DotNet's player controls (the Windows Forms VlcControl and the WPF VlcControl
// that hosts it). The VLC player library can't be had here, so nothing is decoded or drawn: the
// control is a plain black panel that keeps the current media, its state (opening, then playing
// shortly after Play, as the player tells it from its own thread), pause, stop, mute and position.
// The position moves only when set.
using System;
using System.IO;
using System.Threading.Tasks;
using System.Windows.Forms.Integration;
using Vlc.DotNet.Core;
using Vlc.DotNet.Core.Interops.Signatures;

namespace Vlc.DotNet.Forms
{
    public class VlcLibDirectoryNeededEventArgs : EventArgs
    {
        public DirectoryInfo VlcLibDirectory { get; set; }
    }

    public class VlcControl : System.Windows.Forms.Control
    {
        private VlcMedia _media;
        private float _position;

        public VlcControl()
        {
            BackColor = System.Drawing.Color.Black;
        }

        public event EventHandler<VlcLibDirectoryNeededEventArgs> VlcLibDirectoryNeeded;
        public event EventHandler<VlcMediaPlayerPositionChangedEventArgs> PositionChanged;
        public event EventHandler<VlcMediaPlayerEndReachedEventArgs> EndReached;

        /// <summary>The folder of the player library, asked for through VlcLibDirectoryNeeded before the first play.</summary>
        public DirectoryInfo VlcLibDirectory { get; set; }

        public IAudioManagement Audio { get; } = new AudioManagement();

        public bool IsPlaying => _media?.State == MediaStates.Playing;

        /// <summary>How far into the media, from 0 to 1.</summary>
        public float Position
        {
            get => _position;
            set
            {
                float position = Math.Max(0f, Math.Min(1f, value));
                if (position == _position) return;
                _position = position;
                PositionChanged?.Invoke(this, new VlcMediaPlayerPositionChangedEventArgs(position));
                if (position >= 1f && _media != null)
                {
                    _media.SetState(MediaStates.Ended);
                    EndReached?.Invoke(this, new VlcMediaPlayerEndReachedEventArgs());
                }
            }
        }

        public VlcMedia GetCurrentMedia() => _media;

        /// <summary>Loads the media and plays it; the options are kept by no one here.</summary>
        public void Play(Uri mrl, params string[] options)
        {
            EnsureLibDirectory();
            _media?.SetState(MediaStates.Stopped);
            _media = new VlcMedia(mrl);
            _position = 0f;
            Play();
        }

        /// <summary>Plays the current media, if there is one.</summary>
        public void Play()
        {
            var media = _media;
            if (media == null) return;
            media.SetState(MediaStates.Opening);
            Task.Delay(100).ContinueWith(t =>
            {
                if (media == _media && media.State == MediaStates.Opening) media.SetState(MediaStates.Playing);
            });
        }

        public void Pause()
        {
            if (_media != null && (_media.State == MediaStates.Playing || _media.State == MediaStates.Opening))
                _media.SetState(MediaStates.Paused);
        }

        public void Stop()
        {
            if (_media == null) return;
            _media.SetState(MediaStates.Stopped);
            _position = 0f;
        }

        private void EnsureLibDirectory()
        {
            if (VlcLibDirectory != null) return;
            var args = new VlcLibDirectoryNeededEventArgs();
            VlcLibDirectoryNeeded?.Invoke(this, args);
            if (args.VlcLibDirectory == null || !args.VlcLibDirectory.Exists)
                throw new DirectoryNotFoundException("The VLC library folder was not given or does not exist.");
            VlcLibDirectory = args.VlcLibDirectory;
        }

        private class AudioManagement : IAudioManagement
        {
            public bool IsMute { get; set; }
        }
    }
}

namespace Vlc.DotNet.Wpf
{
    /// <summary>The WPF player: hosts the Windows Forms player, which it gives as MediaPlayer.</summary>
    public class VlcControl : WindowsFormsHost
    {
        public VlcControl()
        {
            MediaPlayer = new Vlc.DotNet.Forms.VlcControl();
            Child = MediaPlayer;
        }

        public Vlc.DotNet.Forms.VlcControl MediaPlayer { get; }
    }
}
