using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Threading;


namespace iExplorer
{
	/// <summary>
	/// Interaction logic for iePreviewControl.xaml
	/// </summary>
	internal partial class IEMediaPreviewControl : System.Windows.Controls.UserControl
	{
		/// <summary>
		/// 150 MiB = 150 * 1024 * 1024 = 157,286,400 bytes; the cast to ulong happens before the
		/// multiply.
		/// </summary>
		private const ulong MAX_PREVIEW_SIZE = (ulong)150 * 1024 * 1024;
		private Boolean _isMediaPlaying = false;
		/// <summary>
		/// Height divided by width; 0.6 gives a 500-pixel-wide area a height of 300.
		/// </summary>
		private double _aspectRatio = 0.6f;

		private IEPreviewControl parentPreviewControl;

		private Boolean timelineIsDragging = false;

		public System.Windows.Forms.Integration.WindowsFormsHost qtHost;
		public AxQTOControlLib.AxQTControl qtCtrl;
		/// <summary>
		/// Guards against re-entry, because setting the grid height raises SizeChanged again.
		/// </summary>
		private Boolean _settingMVASize = false;			//  the m v a size

		public IEMediaPreviewControl()
			: base()
		{
			this.InitializeComponent();

			qtHost = new System.Windows.Forms.Integration.WindowsFormsHost();

			// The handler is attached before the host is added, so the first layout already gets
			// the aspect-ratio height.
			grid_MediaViewArea.SizeChanged += 
				new SizeChangedEventHandler(grid_MediaViewArea_SizeChanged);
			grid_MediaViewArea.Children.Add(qtHost);

			qtCtrl = new AxQTOControlLib.AxQTControl();
			qtCtrl.Dock = System.Windows.Forms.DockStyle.Fill;
			qtHost.Child = qtCtrl;

			sli_Timeline.Minimum = 0;
			sli_Timeline.Maximum = 1;
		}

		void Movie_QTEvent(int EventClass, 
			int EventID, 
			int Flags, 
			QTOLibrary.QTEventObject EventObject, 
			ref bool Cancel)
		{
			System.Console.WriteLine(EventObject.ToString());
		}

		void grid_MediaViewArea_SizeChanged(object sender, 
			SizeChangedEventArgs e)
		{
			if (!_settingMVASize)
			{
				_settingMVASize = true;
				// Invoke is synchronous, so the height is set while the guard is still true and
				// the nested SizeChanged is ignored.
				this.Dispatcher.Invoke(new Action(delegate()
				{
					grid_MediaViewArea.Height = grid_MediaViewArea.ActualWidth * _aspectRatio;

				}));
				
				// Clearing the guard lets the next resize recompute the height.
				_settingMVASize = false;
			}
		}

		/// <summary>
		/// Handles when the MediaElement fails to open a file
		/// for some reason.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void mediaElement_MediaFailed(object sender, 
			ExceptionRoutedEventArgs e)
		{
			MessageBox.Show("Unable to open file for a preview. {0}", e.ToString());
		}

		internal void SetParentPreviewControl(IEPreviewControl parent)
		{
			parentPreviewControl = parent;
		}

		/// <summary>
		/// When we catch the MediaOpened event, we want to setup our timeline slider,
		/// we can only do that once we know the duration.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void Element_MediaOpened(object sender,
			EventArgs e)
		{
			// Reads this control's own _currentFSI, not the parent pane's field.
			IEFSIMediaTrack mt = _currentFSI as IEFSIMediaTrack;

			if (mt != null)
			{
				// Slider maximum in milliseconds, for example 245 seconds becomes 245000.
				sli_Timeline.Maximum = Convert.ToDouble(mt.DurationInSeconds) * 1000;

				ResetMediaControls();
			}
		}

		private void SeekToMediaPosition(object sender,
			RoutedPropertyChangedEventArgs<double> args)
		{

			if (qtCtrl.Movie != null)
				qtCtrl.Movie.Time = (int)(args.NewValue / 1000 * qtCtrl.Movie.TimeScale);

			qtCtrl.Width = (int)grid_MediaViewArea.Width;
			qtCtrl.Height = (int)grid_MediaViewArea.Height;
		}

		private void timelinePosition_DragStarted(object sender,
			DragStartedEventArgs e)
		{
			timelineIsDragging = true;
		}

		private void timelinePosition_DragCompleted(object sender,
			DragCompletedEventArgs e)
		{
			timelineIsDragging = false;
		}
		#region Media Preview Controls
		/// <summary>
		/// Either beings playback out of the "Play" button,
		/// or stops playback out of the "Pause" button.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btn_Play_Click(object sender,
			RoutedEventArgs e)
		{
			this.BeginPreviewPlayback();
		}

		/// <summary>
		/// Toggles between play and pause. The button style and the flag flip even when no movie is
		/// loaded.
		/// </summary>
		public void BeginPreviewPlayback()
		{
			if (_isMediaPlaying)
			{
                if (this.qtCtrl.Movie != null)
                    this.qtCtrl.Movie.Pause();
				this.btn_Play.Style = (Style)btn_Play.FindResource("mediaPreviewPlayButtonStyle");
			}
			else
			{
                if (this.qtCtrl.Movie != null)
                    this.qtCtrl.Movie.Play();
				this.btn_Play.Style = (Style)btn_Play.FindResource("mediaPreviewPauseButtonStyle");
			}

			_isMediaPlaying = !_isMediaPlaying;
		}

		/// <summary>
		///  Needed because sometimes video will play on other tabs if we don't do a forced 
		///  stop.
		/// </summary>
		public void StopPreviewPlayback()
		{
            // Stops the movie only while the host is visible and the movie is actually running,
            // where Rate is above 0.
            if (qtCtrl != null && qtHost.IsVisible)
            {
                if (qtCtrl.Movie != null && qtCtrl.Movie.Rate > 0)
                    this.qtCtrl.Movie.Stop();
            }
		}

		private void btn_ToggleMute_Click(object sender,
			RoutedEventArgs e)
		{
			// Assumes a movie is loaded; Movie is used here without a null check.
			this.qtCtrl.Movie.AudioMute = !this.qtCtrl.Movie.AudioMute;

			if (!this.qtCtrl.Movie.AudioMute)
			{
				img_ToggleMute.Source = new System.Windows.Media.Imaging.BitmapImage(
					new Uri("pack://application:,,,/Images/Media Preview/audio.png"));
			}
			else
			{
				img_ToggleMute.Source = new System.Windows.Media.Imaging.BitmapImage(
					new Uri("pack://application:,,,/Images/Media Preview/muteaudio.png"));
			}
		}
		#endregion Media Preview Controls

		private void LoadCachedFileForPreview()
		{
			// Previews only files above 0 bytes and under MAX_PREVIEW_SIZE; it runs on a worker
			// thread.
			if (_currentFSI.FileLength < MAX_PREVIEW_SIZE
				&& _currentFSI.FileLength > 0)
			{
				String filePath = _currentFSI.CachedFilePath;
				// A file that could not be cached is not previewed again (each try started this
				// thread anew, without end).
				if (filePath != null)
					this.PreviewFSI(_currentFSI);
			}
		}

		private void ResetMediaControls()
		{
			this._isMediaPlaying = false;
			// Queued to the dispatcher so callers off the UI thread can reset the button and
			// slider.
			this.Dispatcher.BeginInvoke(
				new Action(() =>
					{
						btn_Play.Style = (Style)btn_Play.FindResource("mediaPreviewPlayButtonStyle");
						sli_Timeline.Value = 0;
					}));
		}

		/// <summary>
		/// **FSI MEDIA PREVIEW PARSING** 
		/// 
		/// Takes in an IEFileSystemItem and chooses what
		/// previews should be shown.  If it's a cached file,
		/// then it will setup a media element to play it.
		/// </summary>
		/// <param name="fsi"></param>
		private IEFileSystemItem _currentFSI;
		/// <summary>
		/// Type is first guessed from the device path so the right area shows at once, then worked
		/// out again from the cached path once it exists.
		/// </summary>
		public void PreviewFSI(IEFileSystemItem fsi)
		{
			this._currentFSI = fsi;

			this.Dispatcher.Invoke(new Action(() =>
				{
					this.imageElement.Source = fsi.DisplayImage;
					this.img_DisplayImage.Source = fsi.DisplayImage; 
				}));

			IEPreviewType previewType = Utilities.MPUtilities.PreviewTypeWithFileName(fsi.DOSPath);

			ResetMediaControls();

			this.SetMediaElementVisible(previewType);

			//
			//  If we don't have a cached file, we can't do any more
			//  preview below here.  This returns if we don't yet have 
			//  a cached file.
			// 
			if (fsi.IsDirectory || !fsi.CachedFilePathIsLoaded)
			{
				if (!fsi.IsDirectory)
				{
					System.Threading.Thread dlLastThreadGUITHREAD = new Thread(LoadCachedFileForPreview);
					dlLastThreadGUITHREAD.Start();
				}
				return;
			}

			if (fsi.CachedFilePath != null)
			{
				previewType = Utilities.MPUtilities.PreviewTypeWithFileName(fsi.CachedFilePath);
				this.ResetMediaControls();
				this.SetMediaElementVisible(previewType);
				
			switch (previewType)
			{
				case IEPreviewType.Video:
				case IEPreviewType.Audio:
				case IEPreviewType.Voicemail:

					String path = fsi.CachedFilePath;

					if (string.IsNullOrEmpty(path))
						return;

					this.Dispatcher.BeginInvoke(
						new Action(() =>
					{
						try
						{
							qtCtrl.URL = path;

							// The aspect ratio changes only when the movie reports a height;
							// otherwise the previous ratio is kept.
							if (this.qtCtrl.Movie.Height > 0)
							{
								_aspectRatio = (double)this.qtCtrl.Movie.Height / (double)this.qtCtrl.Movie.Width;
							}

							// call to resize the grid, centers it as well; audio keeps its 20-pixel player
							if (previewType == IEPreviewType.Video)
								this.grid_MediaViewArea_SizeChanged(null, null);
						}
						catch (Exception ex)
						{
							TorriVo.LogViewer.LogEvent(
								TorriVo.EventType.Error,
								string.Format("Caught exception in PreviewFSI() - {0}", ex.ToString()));
						}

					}));
						return;

					default:

						this.Dispatcher.BeginInvoke(
							new Action(() =>
						{
							// Assumes DisplayImage is non-null with a non-zero width.
							this._aspectRatio = fsi.DisplayImage.Height / fsi.DisplayImage.Width;
							imageElement.Source = fsi.DisplayImage;

							this.grid_MediaViewArea_SizeChanged(null, null);
						}));

						return;
				}
			}
		}

		/// <summary>
		/// Decides what to show in the media element based on the IEPreviewType.
		/// </summary>
		/// <param name="pt"></param>
		private void SetMediaElementVisible(IEPreviewType pt)
		{
			System.Console.WriteLine("_SetMediaElementVisible( **  {0}  ** )", pt.ToString());
			this.Dispatcher.BeginInvoke(
				new Action(() =>
			{
				switch (pt)
				{
					case IEPreviewType.Video:
						ResetMediaControls();
						this.imageElement.Visibility = System.Windows.Visibility.Hidden;
						this.qtHost.Visibility = System.Windows.Visibility.Visible;
						this.grid_MediaControls.Visibility = System.Windows.Visibility.Collapsed;

						qtCtrl.Sizing = QTOControlLib.QTSizingModeEnum.qtMovieFitsControl;
						qtCtrl.BorderStyle = QTOControlLib.BorderStylesEnum.bsNone;
						qtHost.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
						break;

					case IEPreviewType.Audio:
					case IEPreviewType.Voicemail:
						// Audio keeps the player at the bottom with a 20-pixel-high area, leaving
						// room for the image above.
						qtHost.VerticalAlignment = System.Windows.VerticalAlignment.Bottom;
						grid_MediaViewArea.Height = 20f;

						this.qtHost.Visibility = System.Windows.Visibility.Visible;
						imageElement.Visibility = System.Windows.Visibility.Visible;
						this.grid_MediaControls.Visibility = System.Windows.Visibility.Collapsed;
						break;

					default:
						this.qtHost.Visibility = System.Windows.Visibility.Hidden;
						this.grid_MediaControls.Visibility = System.Windows.Visibility.Collapsed;
						imageElement.Visibility = System.Windows.Visibility.Visible;
						break;
				}
			}));
		}
	}
}
