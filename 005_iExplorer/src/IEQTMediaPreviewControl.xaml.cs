/*
 * Previews a selected file-system item in a WPF panel, using a QuickTime ActiveX control inside a
 * WindowsFormsHost for audio and video and a Border for images and other display elements.
 * PreviewFSI is the entry point: while a file is still loading it clears the area and schedules a
 * busy indicator, and otherwise it picks a preview type from the item's path and, once a cached
 * copy exists, from that copy's path. SetMediaElementVisible decides which of the host, the visual
 * border and the control grid are shown, and LoadAudioOrVideoMedia points the control at the
 * cached file. The shared _aspectRatio field, set from the movie or image, sets the view area's
 * height whenever its size changes. Playback, mute, video display and media loading first call
 * ShowWarningIfQuickTimeNotInstalled, whose static check and warning flag are shared by all
 * instances.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Forms.Integration;

using TorriVo;
using AxQTOControlLib;
using QTOLibrary;

using iExplorer.Utilities;
using iExplorer.Main_Window.Main_View_Area.Tab_View.Preview_Control;
using iExplorer.File_System_Item.App_Access;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEQTMediaPreviewControl.xaml
    /// </summary>
    internal partial class IEQTMediaPreviewControl : Main_Window.Main_View_Area.Tab_View.Preview_Control.IEMediaPreviewControl
    {
        /// <summary>
        /// Height cap for the view area when the item is not shown as video or image, for example
        /// before a cached file exists or for audio.
        /// </summary>
        private const double MAX_PREVIEW_HEIGHT_IF_NOT_VIDEO_OR_IMAGE = 200;
        /// <summary>
        /// Host height for audio and voicemail, so that only the control's strip shows at the
        /// bottom while the artwork stays visible above it.
        /// </summary>
        private const double PLAYER_HEIGHT_FOR_CONTROLS_ONLY = 20;

        /// <summary>
        /// Tri-state cache: null means not yet probed. Because it is static, the probe runs once
        /// per process.
        /// </summary>
        private static bool? _isQuickTimeInstalled = null;
        public static bool IsQuickTimeInstalled
        {
            get
            {
                // The probe creates the COM class. Any exception, such as an unregistered
                // component, is taken to mean QuickTime is absent, and that answer is kept from
                // then on.
                if (_isQuickTimeInstalled == null)
                {
                    try
                    {
                        QTOControlLib.QTControlClass cls = new QTOControlLib.QTControlClass();
                        _isQuickTimeInstalled = true;
                    }
                    catch
                    {
                        _isQuickTimeInstalled = false;
                    }
                }

                return (bool)_isQuickTimeInstalled;
            }
        }

        private bool _isMediaPlaying;
        /// <summary>
        /// Static, so the missing-QuickTime warning appears at most once per process, however many
        /// preview controls exist.
        /// </summary>
        private static bool DidShowWarning = false;

        private IEPreviewControl parentPreviewControl = null;


        /// <summary>
        /// The base class gets the WindowsFormsHost rather than the ActiveX control. The host
        /// exists even when QuickTime is missing.
        /// </summary>
        public override FrameworkElement PlayerControl { get { return this.qtHost; } }
        private bool timelineIsDragging = false;
        System.Windows.Forms.Integration.WindowsFormsHost qtHost;
        public AxQTOControlLib.AxQTControl qtCtrl;

        BusyIndicatorDelayer _busyDelayer;
        private IEFileSystemItem _currentFSI = null;

        public IEQTMediaPreviewControl()
        {
            InitializeComponent();

            // The host is always added to the view area. The ActiveX child is created only if the
            // probe succeeds, so qtCtrl stays null otherwise and later callers must not reach it
            // without the install check.
            qtHost = new System.Windows.Forms.Integration.WindowsFormsHost();
            this.grid_MediaViewArea.SizeChanged += new SizeChangedEventHandler(grid_MediaViewArea_SizeChanged);
            this.grid_MediaViewArea.Children.Add(qtHost);

            if (IsQuickTimeInstalled)
            {
                qtCtrl = new AxQTOControlLib.AxQTControl();
                qtCtrl.Dock = System.Windows.Forms.DockStyle.Fill;
                qtHost.Child = qtCtrl;
            }

            // The timeline runs over a normalized 0 to 1 range. ResetMediaControls puts it back to
            // 0.
            this.sli_Timeline.Minimum = 0;
            this.sli_Timeline.Maximum = 1;

            _busyDelayer = new BusyIndicatorDelayer(this.pbLoading);
        }

        private void Movie_QTEvent(int EventClass, int EventID, int Flags, QTOLibrary.QTEventObject EventObject, ref bool Cancel)
        {
            System.Console.WriteLine(EventObject.ToString());
        }

        /// <summary>
        /// Height-to-width ratio of the current media. For example, a 400-wide area gives a
        /// 240-high area with the default 0.6.
        /// </summary>
        double _aspectRatio = .6f;

        /// <summary>
        /// Handles event when the viewing area changes to resize the media element to the correct size.
        /// </summary>
        private void grid_MediaViewArea_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Height follows the width times the ratio. Because the handler ignores its arguments,
            // other methods call it with nulls to apply a new ratio at once.
            this.grid_MediaViewArea.Height = this.grid_MediaViewArea.ActualWidth * _aspectRatio;
        }

        private void mediaElement_MediaFailed(object sender, ExceptionRoutedEventArgs e)
        {
            // the media could not load correctly, display an alert...
            MessageBox.Show("Unable to open file for a preview. {0}", e.ToString());
        }

        public override void SetParentPreviewControl(IEPreviewControl parent)
        {
            parentPreviewControl = parent;
        }

        private void SeekToMediaPosition(object sender, RoutedPropertyChangedEventArgs<double> args)
        {
            if (ShowWarningIfQuickTimeNotInstalled())
                return;

            double okWidth = this.grid_MediaViewArea.Width;
            double okHeight = this.grid_MediaViewArea.Height;

            this.qtCtrl.Width = (int)okWidth;
            this.qtCtrl.Height = (int)okHeight;
        }

        private void timelinePosition_DragStarted(object sender, System.Windows.Controls.Primitives.DragStartedEventArgs e)
        {
            timelineIsDragging = true;
        }

        private void timelinePosition_DragCompleted(object sender, System.Windows.Controls.Primitives.DragCompletedEventArgs e)
        {
            timelineIsDragging = false;
        }

        private void btn_Play_Click(object sender, RoutedEventArgs e)
        {
            BeginPreviewPlayback();
        }

        /// <summary>
        /// Toggles between play and pause and swaps the button style to show the next action. The
        /// flag flips even when no movie is loaded, so the button state can change with nothing
        /// playing.
        /// </summary>
        public override void BeginPreviewPlayback()
        {
            if (ShowWarningIfQuickTimeNotInstalled())
                return;

            if (_isMediaPlaying)
            {
                if (qtCtrl.Movie != null)
                    qtCtrl.Movie.Pause();

                this.btn_Play.Style = this.btn_Play.FindResource("mediaPreviewPlayButtonStyle") as Style;
            }
            else
            {
                if (qtCtrl.Movie != null)
                    qtCtrl.Movie.Play();

                this.btn_Play.Style = this.btn_Play.FindResource("mediaPreviewPauseButtonStyle") as Style;
            }

            _isMediaPlaying = !_isMediaPlaying;
        }

        public override void StopPreviewPlayback()
        {
            // A Rate above zero means the movie is running. The null and visibility checks let
            // this be called safely when QuickTime is absent or the host is hidden.
            if (this.qtCtrl != null && this.qtHost.IsVisible && this.qtCtrl.Movie != null && this.qtCtrl.Movie.Rate > 0)
            {
                this.qtCtrl.Movie.Stop();
            }
        }

        private void btn_ToggleMute_Click(object sender, RoutedEventArgs e)
        {
            if (ShowWarningIfQuickTimeNotInstalled())
                return;

            // The flag is flipped on the movie itself, and the icon is chosen from the new value.
            // The install check guards only qtCtrl, so a movie must already be loaded here.
            this.qtCtrl.Movie.AudioMute = !this.qtCtrl.Movie.AudioMute;

            if (!this.qtCtrl.Movie.AudioMute)
            {
                // Show the audio-on image.
                this.img_ToggleMute.Source = new System.Windows.Media.Imaging.BitmapImage(new Uri("pack://application:,,,/Images/Media Preview/audio.png"));
            }
            else
            {
                // Show the muted image.
                this.img_ToggleMute.Source = new System.Windows.Media.Imaging.BitmapImage(new Uri("pack://application:,,,/Images/Media Preview/muteaudio.png"));
            }
        }

        /// <summary>
        /// Sets the play flag, the play-button style and the timeline back to their idle state, so
        /// a new item never starts out looking as if it were playing.
        /// </summary>
        private void ResetMediaControls()
        {
            this._isMediaPlaying = false;
            this.btn_Play.Style = this.btn_Play.FindResource("mediaPreviewPlayButtonStyle") as Style;

            this.sli_Timeline.Value = 0;
        }

        private void SetVisualSize(IEFileSystemItem fsi)
        {
            // Voicemail items get a fixed 64 by 64 visual. Other items use NaN, WPF's automatic
            // size, so the element sizes to its content.
            if (fsi is IEFSIVoicemailItem)
            {
                this.bd_Visual.Width = 64;
                this.bd_Visual.Height = 64;
            }
            else
            {
                this.bd_Visual.Width = double.NaN;
                this.bd_Visual.Height = double.NaN;
            }
        }

        /// <summary>
        /// When waitingOnFileLoad is true, the area is cleared and a busy indicator is scheduled.
        /// Only a call with false loads and displays content.
        /// </summary>
        public override void PreviewFSI(IEFileSystemItem fsi, bool waitingOnFileLoad)
        {
            _currentFSI = fsi;

            SetVisualSize(fsi);

            IEDeviceAppDirectoryFSI fsiAppDir = fsi as IEDeviceAppDirectoryFSI;
            // Only app directories with no access get the help panel in place of the info list.
            bool _shouldShowAppAccessHelp = (fsiAppDir != null && fsiAppDir.AccessType == AppAccessType.None);

            if (_shouldShowAppAccessHelp)
            {
                this.lv_InfoListView.Visibility = System.Windows.Visibility.Collapsed;
                this.pnlAppAccess.Visibility = System.Windows.Visibility.Visible;
            }
            else
            {
                this.lv_InfoListView.Visibility = System.Windows.Visibility.Visible;
                this.pnlAppAccess.Visibility = System.Windows.Visibility.Collapsed;
            }

            this.ResetMediaControls();

            if (waitingOnFileLoad)
            {
                // The clearing runs through the delayer, so it happens alongside the delayed busy
                // indicator rather than immediately.
                BusyIndicatorDelayer.RunBeforeDelegate runBefore = () =>
                {
                    this.SetMediaElementVisible(IEPreviewType.None);
                    this.bd_Visual.Child = null;
                    this.bd_DisplayVisual.Child = null;
                };

                _busyDelayer.ShowBusyIndicatorAfterDelay(runBefore);
            }
            else
            {
                _busyDelayer.HideBusyIndicator();
                // The first pass uses the original path's type under the 200 cap. If a cached copy
                // is loaded, the cap is lifted and the type is recomputed from the cached path,
                // which then decides how the media is shown.
                this.grid_MediaViewArea.MaxHeight = MAX_PREVIEW_HEIGHT_IF_NOT_VIDEO_OR_IMAGE;

                IEPreviewType pt = Utilities.MPUtilities.PreviewTypeWithFileName(fsi.FullPath);

                SetMediaElementVisible(pt);

                this.bd_Visual.Child = fsi.DisplayElement;
                this.bd_DisplayVisual.Child = fsi.DisplayElement;

                if (fsi.CachedFilePathIsLoaded && fsi.CachedFilePath != null)
                {
                    this.grid_MediaViewArea.MaxHeight = double.MaxValue;
                    pt = Utilities.MPUtilities.PreviewTypeWithFileName(fsi.CachedFilePath);
                    SetMediaElementVisible(pt);

                    switch (pt)
                    {
                        case IEPreviewType.Video:
                        case IEPreviewType.Audio:
                        case IEPreviewType.Voicemail:
                            LoadAudioOrVideoMedia(fsi);
                            break;

                        default:
                            // Non-media previews take their ratio from the display image. For
                            // example, a 400-wide, 300-high image gives 0.75, and the direct
                            // handler call then resizes the area.
                            this._aspectRatio = fsi.DisplayImage.Height / fsi.DisplayImage.Width;
                            this.bd_Visual.Child = fsi.DisplayElement;
                            this.grid_MediaViewArea_SizeChanged(null, null);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Does nothing when no cached path is set. Exceptions from the control are logged rather
        /// than thrown, so the preview stays up with whatever was already shown.
        /// </summary>
        private void LoadAudioOrVideoMedia(IEFileSystemItem fsi)
        {
            string mediaFilePath = fsi.CachedFilePath;

            if (!string.IsNullOrEmpty(mediaFilePath))
            {
                try
                {
                    if (ShowWarningIfQuickTimeNotInstalled())
                        return;

                    this.qtCtrl.URL = mediaFilePath;

                    // The ratio is only replaced when the movie reports a height, which skips
                    // files without a picture. Example: a 640 by 480 movie at scale 1 gives 480 /
                    // 640 = 0.75.
                    if (this.qtCtrl.Movie.Height > 0)
                    {
                        this._aspectRatio = (this.qtCtrl.Movie.Height / qtCtrl.ScaleY) / (this.qtCtrl.Movie.Width / qtCtrl.ScaleX);
                    }

                    this.grid_MediaViewArea_SizeChanged(null, null);
                }
                catch (Exception ex)
                {
                    LogViewer.LogEvent(LogLevel.Crit, String.Format("Caught exception in PreviewFSI() - {0}", ex.ToString()));
                }
            }
        }

        /// <summary>
        /// Each branch sets visibility for the host, the visual border and the control grid, and
        /// every branch collapses grid_MediaControls.
        /// </summary>
        private void SetMediaElementVisible(IEPreviewType pt)
        {
            System.Console.WriteLine("_SetMediaElementVisible( **  {0}  ** )", pt.ToString());

            switch (pt)
            {
                case IEPreviewType.Video:
                    {
                        // Without QuickTime, the method returns before changing any visibility, so
                        // the previous layout remains.
                        if (ShowWarningIfQuickTimeNotInstalled())
                            return;

                        ResetMediaControls();

                        bd_Visual.Visibility = System.Windows.Visibility.Hidden;
                        qtHost.MaxHeight = double.MaxValue;
                        qtHost.Visibility = System.Windows.Visibility.Visible;
                        grid_MediaControls.Visibility = System.Windows.Visibility.Collapsed;
                        qtCtrl.Sizing = QTOControlLib.QTSizingModeEnum.qtMovieFitsControl;
                        qtCtrl.BorderStyle = QTOControlLib.BorderStylesEnum.qtNoBorder;
                        qtHost.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
                    }
                    break;

                case IEPreviewType.Audio:
                case IEPreviewType.Voicemail:
                    {
                        // The audio layout pins the host to the bottom at control-strip height and
                        // keeps the artwork border visible.
                        qtHost.VerticalAlignment = System.Windows.VerticalAlignment.Bottom;
                        this.grid_MediaViewArea.MaxHeight = MAX_PREVIEW_HEIGHT_IF_NOT_VIDEO_OR_IMAGE;
                        qtHost.MaxHeight = PLAYER_HEIGHT_FOR_CONTROLS_ONLY;
                        qtHost.Visibility = System.Windows.Visibility.Visible;
                        bd_Visual.Visibility = System.Windows.Visibility.Visible;
                        grid_MediaControls.Visibility = System.Windows.Visibility.Collapsed;
                    }
                    break;

                default:
                    // Any other type hides the host without collapsing it, so it keeps its layout
                    // space, and only the visual border is shown.
                    qtHost.Visibility = System.Windows.Visibility.Hidden;
                    grid_MediaControls.Visibility = System.Windows.Visibility.Collapsed;
                    bd_Visual.Visibility = System.Windows.Visibility.Visible;
                    break;
            }
        }

        private void btnAppAccessHelp_Click(object sender, RoutedEventArgs e)
        {
            string theLink = "http://help.example/customer/portal/articles/1942869";
            // Opens the help page through the shell, which normally uses the default browser.
            System.Diagnostics.Process.Start(theLink);
        }

        /// <summary>
        /// Returns true when the caller must stop because QuickTime is absent. The dialog is shown
        /// only on the first such call.
        /// </summary>
        private bool ShowWarningIfQuickTimeNotInstalled()
        {
            if (IsQuickTimeInstalled)
                return false;

            if (!DidShowWarning)
            {
                System.Windows.MessageBox.Show("QuickTime must be installed in order to play media.", "QuickTime Not Installed", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                DidShowWarning = true;
            }

            return true;
        }

        /// <summary>
        /// These overrides give the base class access to the parts defined in XAML.
        /// </summary>
        public override System.Windows.Controls.ListView InfoListView
        {
            get { return this.lv_InfoListView; }
        }

        public override System.Windows.Controls.TextBlock BigTitle1
        {
            get { return this.tb_BigTitle1; }
        }

        public override System.Windows.Controls.TextBlock BigTitle2
        {
            get { return this.tb_BigTitle2; }
        }

        public override System.Windows.Controls.TextBlock SmallTitle1
        {
            get { return this.tb_SmallTitle1; }
        }

        public override System.Windows.Controls.TextBlock SmallTitle2
        {
            get { return this.tb_SmallTitle2; }
        }

        public override System.Windows.Controls.GridView InfoGrid
        {
            get { return this.grd_InfoGrid; }
        }

        public override System.Windows.Controls.Grid MediaViewArea
        {
            get { return this.grid_MediaViewArea; }
        }

        public override System.Windows.Controls.Border DisplayVisual
        {
            get { return this.bd_DisplayVisual; }
        }

        public override System.Windows.Controls.Border Visual
        {
            get { return this.bd_Visual; }
        }
    }
}
