/*
 * Shows any element as an overlay inside a parent Grid and blocks the caller until it is
 * dismissed. Show adds the control to the grid and hides the preview player, which would otherwise
 * cover the overlay. It then loops, pumping the dispatcher at background priority every 20 ms,
 * until HideHandlerDialog sets the hide flag or the dispatcher begins shutting down. OK, Cancel
 * and the caller's done button set the result and call HideHandlerDialog, which ends the loop and
 * removes the control from the grid.
 */
using System;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEModalDialog.xaml
    /// </summary>
    public partial class IEModalDialog : UserControl
    {
        private bool _hideRequest = false;
        private bool _result;
        private Grid _parent;

        public IEModalDialog(Grid parent)
        {
            InitializeComponent();
            _parent = parent;
        }


        public bool Show(UIElement uiel, Button btnDone, bool includeBackground)
        {
            // The check stops the control being added twice when Show is called again on the same
            // instance.
            if (!_parent.Children.Contains(this))
            {
                _parent.Children.Add(this);
            }

            //Hide Preview content such as WebView2 or InAppPurchaseTrialViewer, which acts as an overlay and won't allow MessageBoxes to appear on top of it.
            var previewVis = System.Windows.Visibility.Hidden;
            // Invoke runs synchronously on the preview's dispatcher, so the saved visibility is
            // captured before the overlay appears and restored after the loop.
            MainTabControl.SharedInstance.PreviewControl.Dispatcher.Invoke(() =>
            {
                previewVis = MainTabControl.SharedInstance.PreviewControl.PlayerControl.Visibility;
                MainTabControl.SharedInstance.PreviewControl.PlayerControl.Visibility = System.Windows.Visibility.Hidden;
            });

            if (includeBackground)
            {
                border_ContentArea.Background = Brushes.AliceBlue;
                border_ContentArea.BorderBrush = Brushes.Black;
            }
            else
            {
                border_ContentArea.BorderBrush = null;
                border_ContentArea.Background = null;
            }

            border_ContentArea.Child = uiel;
            // A click on the caller's done button counts as OK.
            btnDone.Click += btnDone_Click;

            this.Visibility = Visibility.Visible;

            // The flag is reset so that a hide from an earlier showing does not end this loop at
            // once.
            _hideRequest = false;

            while (!_hideRequest)
            {
                //Close window if app is closed 
                if (this.Dispatcher.HasShutdownStarted || this.Dispatcher.HasShutdownFinished)
                    break;

                // Invoking an empty delegate at Background priority makes the dispatcher first
                // process pending higher-priority work such as input and rendering. This keeps the
                // UI responsive while Show has not returned, and the 20 ms sleep limits CPU use.
                this.Dispatcher.Invoke(
                    DispatcherPriority.Background,
                    new ThreadStart(delegate { }));

                Thread.Sleep(20);
            }

            //Always restore Preview control visibility
            MainTabControl.SharedInstance?.PreviewControl.Dispatcher.Invoke(() =>
            {
                MainTabControl.SharedInstance.PreviewControl.PlayerControl.Visibility = previewVis;
            });

            // If the loop ended because of shutdown rather than a button, this returns whatever
            // result was last set, false on a new instance.
            return _result;
        }

        /// <summary>
        /// The older windows' name for Show.
        /// </summary>
        public bool ShowCustomDialog(UIElement uiel, Button btnDone, bool includeBackground) => Show(uiel, btnDone, includeBackground);

        public void HideHandlerDialog()
        {
            // Only the flag is set here; the loop in Show sees it on its next pass and then
            // returns.
            _hideRequest = true;
            _parent.Children.Remove(this);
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

        private void btnDone_Click(object sender, RoutedEventArgs e)
        {
            OkButton_Click(sender, e);
        }

    }
}
