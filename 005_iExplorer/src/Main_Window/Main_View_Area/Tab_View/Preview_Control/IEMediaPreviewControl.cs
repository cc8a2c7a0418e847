/*
 * Abstract base for media preview user controls. Derived controls implement playback start and
 * stop, previewing a file system item and linking back to their owning PreviewControl, and expose
 * their title text blocks, info list and grid, media area, borders and player element so shared
 * code can reach them without knowing the concrete control.
 */
using System.Windows;
using System.Windows.Controls;

namespace iExplorer.Main_Window.Main_View_Area.Tab_View.Preview_Control
{
    public abstract class IEMediaPreviewControl : UserControl
    {
        public abstract void SetParentPreviewControl(PreviewControl parent);

        public abstract void BeginPreviewPlayback();

        public abstract void StopPreviewPlayback();

        public abstract void PreviewFSI(FileSystemItem fsi, bool waitingOnFileLoad);

        public abstract ListView InfoListView { get; }

        public abstract TextBlock BigTitle1 { get; }

        public abstract TextBlock BigTitle2 { get; }

        public abstract TextBlock SmallTitle1 { get; }

        public abstract TextBlock SmallTitle2 { get; }

        public abstract GridView InfoGrid { get; }

        public abstract Grid MediaViewArea { get; }

        public abstract Border DisplayVisual { get; }

        public abstract Border Visual { get; }

        public abstract FrameworkElement PlayerControl { get; }
    }
}
