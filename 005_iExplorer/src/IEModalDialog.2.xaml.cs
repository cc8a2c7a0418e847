/*
 * Shows a caller-supplied element as an overlay inside the window and blocks the calling code
 * until the overlay is dismissed, then returns whether it was confirmed. ShowCustomDialog disables
 * the parent given to SetParent, hides the active tab's media preview host and spins a wait loop
 * until HideHandlerDialog sets the hide flag. The OK, Cancel and done-button handlers set the
 * result and then call HideHandlerDialog. SetParent must run first, since the parent is disabled
 * and re-enabled directly.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Threading;
using System.Windows.Threading;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEModalDialog.xaml
	/// </summary>
	internal partial class IEModalDialog : UserControl
	{
		private bool _hideRequest = false;
		private bool _result = false;
		private UIElement _parent;

		public IEModalDialog()
		{
			InitializeComponent();

			Visibility = Visibility.Hidden;
		}
		
		public void SetParent(UIElement parent)
		{
			_parent = parent;
		}


		public bool ShowCustomDialog(UIElement uiel, Button btnDone, Boolean includeBackground)
		{
			if(IEMainWindow.ActiveWindow.btn_RegisterIExplorer.IsVisible == true) {
				IEMainWindow.ActiveWindow.btn_RegisterIExplorer.IsEnabled = false;
			}
			
			if(uiel == null) TorriVo.LogViewer.LogEvent ((int)TorriVo.LogLevel.ERROR, "ShowCustomDialog - UIElement is null");
			if(btnDone == null) TorriVo.LogViewer.LogEvent ((int)TorriVo.LogLevel.ERROR, "ShowCustomDialog - btnDone is null");
			if(_parent == null) TorriVo.LogViewer.LogEvent ((int)TorriVo.LogLevel.ERROR, "ShowCustomDialog - _parent is null");

			// turn off QuickTime Player 

			Visibility previewVis = Visibility.Hidden;
			
			// Records the preview host's visibility before hiding it so the same state can be
			// restored after the dialog closes. The access goes through that control's own
			// dispatcher.
			IETabItemControl.GlobalActiveTabItemControl.previewControl.ctrl_mediaPreviewControl.Dispatcher.Invoke(new ThreadStart(delegate
			{
				previewVis = IETabItemControl.GlobalActiveTabItemControl.previewControl.ctrl_mediaPreviewControl.qtHost.Visibility;
				IETabItemControl.GlobalActiveTabItemControl.previewControl.ctrl_mediaPreviewControl.qtHost.Visibility = Visibility.Hidden;
			}));

			if(includeBackground == true) {
				border_ContentArea.Background = Brushes.AliceBlue;
				border_ContentArea.BorderBrush = Brushes.Black;
			} else {
				border_ContentArea.BorderBrush = null;
				border_ContentArea.Background = null;
			}

			border_ContentArea.Child = uiel;
			// A click on the done button goes through btnDone_Click and counts as confirmation, so
			// the call returns true.
			btnDone.Click += new RoutedEventHandler(btnDone_Click);

			Visibility = Visibility.Visible;
			_parent.IsEnabled = false;
			_hideRequest = false;

			// Each pass runs an empty delegate at Background priority, which lets queued input and
			// rendering work, including the clicks that set _hideRequest, be processed. The loop
			// also ends if the dispatcher begins shutting down.
			while(false == _hideRequest)
			{
				if(Dispatcher.HasShutdownStarted || Dispatcher.HasShutdownFinished)
				{
					break;
				}
				// perform doing nothing for 20ms, which prevents too much CPU usage.
				this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new ThreadStart(delegate { }));
				Thread.Sleep(20);
			}

			if(IETabItemControl.GlobalActiveTabItemControl != null) {
				IETabItemControl.GlobalActiveTabItemControl.previewControl.ctrl_mediaPreviewControl.Dispatcher.Invoke(new ThreadStart(delegate {
					IETabItemControl.GlobalActiveTabItemControl.previewControl.ctrl_mediaPreviewControl.qtHost.Visibility = previewVis;
				}));
			}
			

			// _result is not reset when a call starts, so it holds the value set by the most
			// recent OK, Cancel or done click.
			return _result;
		}

		/// <summary>
		/// Also callable directly to close the dialog without changing _result.
		/// </summary>
		public void HideHandlerDialog() {
			_hideRequest = true;
			Visibility = Visibility.Hidden;
			_parent.IsEnabled = true;
			ResetRegisterButtonState();
		}

		private void OkButton_Click(object sender, RoutedEventArgs e)
		{
			_result = true;
			HideHandlerDialog();
		}

    private void CancelButton_Click(object sender, RoutedEventArgs e)
		{
			_result = false;
			HideHandlerDialog();
		}

		private void btnDone_Click(object sender, RoutedEventArgs e) {
			ResetRegisterButtonState();
			OkButton_Click(sender, e);
		}

		private void ResetRegisterButtonState() {
			if( IEMainWindow.ActiveWindow.btn_RegisterIExplorer.IsVisible == true) {
				IEMainWindow.ActiveWindow.btn_RegisterIExplorer.IsEnabled = true;
			}
		}
	}
}
