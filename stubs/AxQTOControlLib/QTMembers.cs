// Stand-in for the rest of QuickTime's ActiveX control library that 005's C# previews call:
// the control's sizing, border and scale, the movie's pause, rate, mute, size and position, the
// control class whose creation tells whether QuickTime is there, and the event object.
// The stand-in decodes no media: a movie's Width and Height are 0 (its size is unknown).
namespace AxQTOControlLib
{
    public partial class AxQTControl
    {
        public QTOControlLib.QTSizingModeEnum Sizing { get; set; }
        public QTOControlLib.BorderStylesEnum BorderStyle { get; set; }
        public float ScaleX { get; set; } = 1;
        public float ScaleY { get; set; } = 1;
    }

    public partial class QTMovie
    {
        public void Pause() { Stop(); }
        /// <summary>1 while the movie plays, 0 when stopped or paused.</summary>
        public float Rate { get { return IsPlaying ? 1 : 0; } }
        public bool AudioMute { get; set; }
        public int Width { get { return 0; } }
        public int Height { get { return 0; } }
        /// <summary>Position in TimeScale units per second; the stand-in only keeps it.</summary>
        public int Time { get; set; }
        public int TimeScale { get { return 600; } }
    }
}

namespace QTOControlLib
{
    public enum QTSizingModeEnum { qtControlFitsMovie = 0, qtMovieFitsControl = 1 }
    public enum BorderStylesEnum { bsNone = 0, qtNoBorder = 0, bsPlain = 1 }

    /// <summary>The control's class: creating it succeeds where the control (here the stand-in) is present.</summary>
    public class QTControlClass { }
}

namespace QTOLibrary
{
    public class QTEventObject { }
}
