/*
 * Previews a selected file system item, playing video, audio and voicemail in an embedded VLC
 * player and showing other items as their display element. PreviewFSI is the entry point: it sizes
 * the visual, chooses between the info list and the app-access panel, and resets the controls. It
 * then either hands the busy indicator to the delayer while the file loads, or picks a preview
 * type from the cached file and loads media through PlayAndImmediatelyPause. The timeline slider
 * and the player position update each other, and the _updatingSlider and timelineIsDragging flags
 * break the loop. VLC is looked for once per process; when it is absent, the player is never
 * created and the media controls stay hidden.
 */
using iExplorer.Utilities;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Vlc.DotNet.Core;
using Vlc.DotNet.Forms;
using Vlc.DotNet.Wpf;
using System.IO;
using TorriVo;
using iExplorer.File_System_Item.App_Access;
using iExplorer.File_System_Item;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEVLCMediaPreviewControl.xaml
    /// </summary>
    internal partial class IEVLCMediaPreviewControl : UserControl
    {
        // Maximum preview size is 150 MB.
        private const ulong MAX_PREVIEW_SIZE = 150UL * 1024 * 1024;

        /// <summary>
        /// Tracks which action the play button offers; BeginPreviewPlayback flips it and
        /// ResetMediaControls clears it, independent of the player's own IsPlaying.
        /// </summary>
        private bool _isMediaPlaying;
        private IEPreviewControl parentPreviewControl;
        /// <summary>
        /// True while the user drags the slider thumb, so that position events from the player
        /// don't move the thumb under the cursor.
        /// </summary>
        private bool timelineIsDragging = false;

        // used to avoid feedback loop while updating slider and seeking
        private bool _updatingSlider = false;

        /// <summary>
        /// Stays null when the VLC libraries are not found, which is why the playback, stop, mute
        /// and load paths check it first.
        /// </summary>
        private Vlc.DotNet.Wpf.VlcControl vlcControl;

        // We don't really want to show the busy control unless the loading is taking
        // longer than a second. This will delay the display of the busy controls if they're needed.
        private BusyIndicatorDelayer _busyDelayer;

        private IEFileSystemItem _currentFSI;
        /// <summary>
        /// Re-entrancy guard, because setting the grid's Height raises SizeChanged again.
        /// </summary>
        private bool _settingMVASize;
        /// <summary>
        /// Height-to-width ratio of the preview area; the default 0.6 makes a 500 px wide area 300
        /// px tall. Non-media previews replace it with their image's ratio.
        /// </summary>
        private double _aspectRatio = 0.6f;
        /// <summary>
        /// Static cache shared by all instances; it stays null until IsVLCInstalled is first read.
        /// </summary>
        private static bool? _isVLCInstalled = null;
        /// <summary>
        /// Static, so the missing-VLC warning appears at most once per process, whatever the number
        /// of controls.
        /// </summary>
        private static bool DidShowWarning = false;

        public FrameworkElement PlayerControl => vlcControl;

        public IEVLCMediaPreviewControl()
        {
            InitializeComponent();

            grid_MediaViewArea.SizeChanged += grid_MediaViewArea_SizeChanged;
            // A 0 to 1 range matches VLC's Position, which is a fraction of the media length, so a
            // slider value of 0.25 means a quarter of the way through.
            sli_Timeline.Minimum = 0;
            sli_Timeline.Maximum = 1;
            if (IsVLCInstalled)
            {
                SetupVLCControl();
            }
            else
            {
                grid_MediaControls.Visibility = Visibility.Collapsed;
            }
            _busyDelayer = new BusyIndicatorDelayer(pbLoading);
        }

        private void SetupVLCControl()
        {
            vlcControl = new Vlc.DotNet.Wpf.VlcControl();
            vlcControl.MediaPlayer.VlcLibDirectoryNeeded += OnVlcControlNeedsLibDirectory;
            vlcControl.MediaPlayer.PositionChanged += OnMediaPlayerPositionChanged;
            vlcControl.MediaPlayer.EndReached += OnMediaPlayerEndReached;
            vlcControl.MediaPlayer.BackColor = System.Drawing.Color.Black;

            // Hooks application exit so that the player is stopped and disposed at shutdown.
            Application.Current.Exit += CleanUpVLC;

            grid_MediaViewArea.Children.Add(vlcControl);
        }

        private void CleanUpVLC(object sender, ExitEventArgs e)
        {
            // Each cleanup step has its own try, so a failure in one step doesn't skip the others.
            try
            {
                vlcControl.MediaPlayer.Stop();
            }
            catch { }
            try
            {
                vlcControl.MediaPlayer.Dispose();
            }
            catch { }
            try
            {
                vlcControl.Dispose();
            }
            catch { }
        }

        private static DirectoryInfo VLCLibDirectory
        {
            get
            {
                // Resolves against the application's base directory, and only the x64 subfolder of
                // VLCLib is checked.
                string vlcPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VLCLib", "x64");
                return new DirectoryInfo(vlcPath);
            }
        }

        public static bool IsVLCInstalled
        {
            get
            {
                if (!_isVLCInstalled.HasValue)
                {
                    // True only when the folder exists and directly holds at least one file,
                    // because GetFiles ignores subfolders. The result is cached, so files added
                    // later are not seen until restart.
                    _isVLCInstalled = VLCLibDirectory.Exists && VLCLibDirectory.GetFiles().Length > 0;
                }
                return _isVLCInstalled.Value;
            }
        }

        /// <summary>
        /// Returns true when VLC is missing, telling the caller to skip player setup. The message
        /// box is posted through the dispatcher, so it appears after the current work finishes.
        /// </summary>
        private bool ShowWarningIfVLCNotInstalled()
        {
            if (!IsVLCInstalled)
            {
                if (!DidShowWarning)
                {
                    this.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        MessageBox.Show("VLC must be installed in order to play media.",
                        "VLC Not Installed",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning);
                    }));
                    DidShowWarning = true;
                }
                return true;
            }
            return false;
        }

        internal void SetParentPreviewControl(IEPreviewControl parent)
        {
            parentPreviewControl = parent;
        }

        private void OnVlcControlNeedsLibDirectory(object sender, VlcLibDirectoryNeededEventArgs e)
        {
            // Answers VLC's request for its native library folder with the same folder that
            // IsVLCInstalled checked.
            e.VlcLibDirectory = VLCLibDirectory;
        }

        private void OnMediaPlayerPositionChanged(object sender, VlcMediaPlayerPositionChangedEventArgs e)
        {
            // While the user is dragging, position updates are dropped so that the user's thumb
            // position wins.
            if (!timelineIsDragging)
            {
                // Cache position broken out to avoid cross thread exception.
                var position = vlcControl.MediaPlayer.Position;

                // Dispatcher needed to avoid cross thread exception.
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    // The flag wraps the assignment so that SeekToMediaPosition ignores this
                    // change instead of seeking the player back to where it already is.
                    _updatingSlider = true;
                    sli_Timeline.Value = position;
                    _updatingSlider = false;
                }));
            }
        }

        private void OnMediaPlayerEndReached(object sender, VlcMediaPlayerEndReachedEventArgs e)
        {
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                // Runs on the dispatcher because VLC raises this event off the UI thread. It
                // rewinds and replays the current media paused, so the first frame stays visible
                // and Play starts from the beginning.
                vlcControl.MediaPlayer.Position = 0;
                ResetMediaControls();
                PlayAndImmediatelyPause(null);
            }));
        }

        public void BeginPreviewPlayback()
        {
            if (vlcControl == null)
            {
                return;
            }
            // The branch follows the _isMediaPlaying flag, and the button style is swapped to
            // offer the opposite action.
            if (_isMediaPlaying)
            {
                if (vlcControl.MediaPlayer.IsPlaying)
                {
                    vlcControl.MediaPlayer.Pause();
                }
                btn_Play.Style = btn_Play.FindResource("mediaPreviewPlayButtonStyle") as Style;
            }
            else
            {
                if (vlcControl.MediaPlayer.GetCurrentMedia() != null)
                {
                    vlcControl.MediaPlayer.Play();
                }
                btn_Play.Style = btn_Play.FindResource("mediaPreviewPauseButtonStyle") as Style;
            }
            _isMediaPlaying = !_isMediaPlaying;
        }

        public void StopPreviewPlayback()
        {
            if (vlcControl == null)
            {
                return;
            }
            vlcControl.MediaPlayer.Stop();
        }

        private void btn_Play_Click(object sender, RoutedEventArgs e)
        {
            BeginPreviewPlayback();
        }

        private void btn_ToggleMute_Click(object sender, RoutedEventArgs e)
        {
            if (vlcControl == null)
            {
                return;
            }
            // The icon is chosen from the mute state after the toggle, so it always shows the new
            // state.
            vlcControl.MediaPlayer.Audio.IsMute = !vlcControl.MediaPlayer.Audio.IsMute;

            if (!vlcControl.MediaPlayer.Audio.IsMute)
            {
                img_ToggleMute.Source = new BitmapImage(new Uri("pack://application:,,,/Images/Media Preview/audio.png"));
            }
            else
            {
                img_ToggleMute.Source = new BitmapImage(new Uri("pack://application:,,,/Images/Media Preview/muteaudio.png"));
            }
        }

        private void timelinePosition_DragStarted(object sender, DragStartedEventArgs e)
        {
            timelineIsDragging = true;
        }

        private void timelinePosition_DragCompleted(object sender, System.Windows.Controls.Primitives.DragCompletedEventArgs e)
        {
            timelineIsDragging = false;
        }

        private void ResetMediaControls()
        {
            _isMediaPlaying = false;
            btn_Play.Style = btn_Play.FindResource("mediaPreviewPlayButtonStyle") as Style;
            sli_Timeline.Value = 0;
        }

        private void SeekToMediaPosition(object sender, RoutedPropertyChangedEventArgs<double> args)
        {
            if (_updatingSlider)
            {
                return;
            }
            // NewValue is already a 0 to 1 fraction, so it passes straight into Position.
            vlcControl.MediaPlayer.Position = (float)args.NewValue;
        }

        /// <summary>
        /// Main thread. Handles loading the preview for the current FSI.
        /// </summary>
        public void PreviewFSI(IEFileSystemItem fsi, bool waitingOnFileLoad)
        {
            _currentFSI = fsi;

            SetVisualSize(fsi);

            // Show info or not.
            var appAccessItem = fsi as IEDeviceAppDirectoryFSI;
            // The app-access panel replaces the info list only for app directory items whose
            // AccessType is None, which are the ones that don't act as directories.
            bool showAppAccessInfo = appAccessItem != null && appAccessItem.AccessType == AppAccessType.None;
            lv_InfoListView.Visibility = showAppAccessInfo ? Visibility.Collapsed : Visibility.Visible;
            pnlAppAccess.Visibility = showAppAccessInfo ? Visibility.Visible : Visibility.Collapsed;

            // Reset before every preview so the play state and slider position don't carry over
            // from the previous item.
            ResetMediaControls();

            if (waitingOnFileLoad)
            {
                // The clearing of visuals is handed to the busy delayer together with the
                // indicator, instead of blanking the preview at once.
                _busyDelayer.ShowBusyIndicatorAfterDelay(() =>
                {
                    SetMediaElementVisible(IEPreviewType.None);
                    bd_Visual.Child = null;
                    bd_DisplayVisual.Child = null;
                });
            }
            else
            {
                _busyDelayer.HideBusyIndicator();

                IEPreviewType pt;
                // The first guess comes from the item's path; once a cached file exists, the type
                // is picked again from that file's name.
                pt = MPUtilities.PreviewTypeWithFileName(fsi.FullPath);
                SetMediaElementVisible(pt);
                bd_Visual.Child = fsi.DisplayElement;
                bd_DisplayVisual.Child = fsi.DisplayElement;
                if (fsi.CachedFilePathIsLoaded && fsi.CachedFilePath != null)
                {
                    pt = MPUtilities.PreviewTypeWithFileName(fsi.CachedFilePath);
                    SetMediaElementVisible(pt);

                    switch (pt)
                    {
                        case IEPreviewType.Video:
                        case IEPreviewType.Audio:
                        case IEPreviewType.Voicemail:
                            LoadMediaInPlayer(fsi);
                            break;
                        default:
                            // For non-media items the ratio comes from the display image: an image
                            // 200 tall and 400 wide gives 0.5. The size handler is then called
                            // directly so the area resizes now instead of waiting for a layout
                            // change.
                            _aspectRatio = fsi.DisplayImage.Height / fsi.DisplayImage.Width;
                            bd_Visual.Child = fsi.DisplayElement;
                            grid_MediaViewArea_SizeChanged(null, null);
                            break;
                    }
                }
            }
        }

        private void SetMediaElementVisible(IEPreviewType pt)
        {
            switch (pt)
            {
                case IEPreviewType.Video:

                    // When VLC is missing, this case changes no visibility at all.
                    if (!ShowWarningIfVLCNotInstalled())
                    {
                        ResetMediaControls();

                        bd_Visual.Visibility = Visibility.Hidden;
                        vlcControl.Visibility = System.Windows.Visibility.Visible;
                        grid_MediaControls.Visibility = Visibility.Visible;
                    }
                    break;
                case IEPreviewType.Audio:
                case IEPreviewType.Voicemail:

                    // Audio keeps the static visual, such as an icon, and hides the video surface
                    // while still showing the playback controls.
                    if (!ShowWarningIfVLCNotInstalled())
                    {
                        // We don't want controls to take up as much space for audio.
                        grid_MediaViewArea.Height = 20;

                        vlcControl.Visibility = System.Windows.Visibility.Hidden;
                        bd_Visual.Visibility = Visibility.Visible;
                        grid_MediaControls.Visibility = Visibility.Visible;
                    }
                    break;
                default:

                    // Null-checked because vlcControl is never created without VLC.
                    if (vlcControl != null)
                    {
                        vlcControl.Visibility = System.Windows.Visibility.Hidden;
                    }

                    grid_MediaControls.Visibility = Visibility.Collapsed;
                    bd_Visual.Visibility = Visibility.Visible;
                    break;
            }
        }

        private void LoadMediaInPlayer(IEFileSystemItem fsi)
        {
            // Needs a cached local file, and a null or empty path does nothing. Exceptions from
            // loading are logged rather than passed on to the caller.
            string mediaPath = fsi.CachedFilePath;
            if (!string.IsNullOrEmpty(mediaPath))
            {
                try
                {
                    if (vlcControl == null)
                    {
                        return;
                    }
                    // Loads the media paused on its first frame, then resizes the view area to the
                    // current ratio.
                    PlayAndImmediatelyPause(new Uri(mediaPath));
                    grid_MediaViewArea_SizeChanged(null, null);
                }
                catch (Exception ex)
                {
                    LogViewer.LogEvent(LogLevel.IE_ERROR, string.Format("Caught exception in PreviewFSI() - {0}", ex.ToString()));
                }
            }
        }

        /// <summary>
        /// A null URI replays the media already loaded, which is how the end-of-media handler
        /// rewinds.
        /// </summary>
        private void PlayAndImmediatelyPause(Uri mediaUri)
        {
            if (mediaUri != null)
            {
                vlcControl.MediaPlayer.Play(mediaUri, null);
            }
            else
            {
                vlcControl.MediaPlayer.Play();
            }

            VlcMedia newMedia = vlcControl.MediaPlayer.GetCurrentMedia();
            // Declared as null first so the lambda can refer to itself and unsubscribe.
            EventHandler<VlcMediaStateChangedEventArgs> pauseOnPlay = null;
            pauseOnPlay = (sender, e) =>
                {
                    // Acts only on the first Playing state, then removes itself, so a later Play
                    // by the user is not paused again.
                    if (e.State == Vlc.DotNet.Core.Interops.Signatures.MediaStates.Playing)
                    {
                        newMedia.StateChanged -= pauseOnPlay;
                        vlcControl.MediaPlayer.Pause();
                        this.Dispatcher.BeginInvoke((Action)(() =>
                        {
                            ResetMediaControls();
                            // Updates the UI on the dispatcher, resetting the buttons and placing
                            // the slider at the player's actual paused position.
                            sli_Timeline.Value = vlcControl.MediaPlayer.Position;
                        }));
                    }
                };
            newMedia.StateChanged += pauseOnPlay;
        }

        /// <summary>
        /// Controls the height of the media viewer based on the width in an aspect ratio that
        /// matches whatever we're trying to preview.
        /// </summary>
        private void grid_MediaViewArea_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (!_settingMVASize)
            {
                _settingMVASize = true;
                // For example, an ActualWidth of 400 with the default ratio gives a height of 240.
                grid_MediaViewArea.Height = grid_MediaViewArea.ActualWidth * _aspectRatio;
                _settingMVASize = false;
            }
        }

        // Give round icons for audio & voicemail.
        private void SetVisualSize(IEFileSystemItem fsi)
        {
            // Voicemail items get a fixed 64 by 64 visual, while NaN gives every other item back
            // automatic sizing.
            if (fsi is IEFSIVoicemailItem)
            {
                bd_Visual.Width = 64;
                bd_Visual.Height = 64;
            }
            else
            {
                bd_Visual.Width = double.NaN;
                bd_Visual.Height = double.NaN;
            }
        }

        private void btnAppAccessHelp_Click(object sender, RoutedEventArgs e)
        {
            var url = "http://support.example/customer/portal/articles/1942869";
            // Process.Start hands the address to the shell, which opens it with the default
            // handler.
            System.Diagnostics.Process.Start(url);
        }
    }
}
