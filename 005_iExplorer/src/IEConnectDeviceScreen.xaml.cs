/*
 * Shows a progress indicator for three seconds after the control loads, then swaps it for the
 * connect-device image and decides whether to show the backup browse button. The isLoading flag
 * turns ShowOrHideBackupBrowseButton into a no-op until the timer fires, so outside calls cannot
 * reveal the button early. System.Timers.Timer raises Elapsed on a thread-pool thread, so the UI
 * changes are posted through the Dispatcher.
 */
using System;
using System.Timers;
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
    internal partial class IEConnectDeviceScreen : UserControl
    {
        public IEMainWindow _mainWindow;
        /// <summary>
        /// Starts true; only t_Elapsed clears it.
        /// </summary>
        private bool isLoading = true;

        public IEConnectDeviceScreen()
        {
            InitializeComponent();
        }

        private void t_Elapsed(object sender, ElapsedEventArgs e)
        {
            Timer timer = (Timer)sender;
            // Stopped on the first tick so the three-second delay runs once rather than repeating.
            timer.Stop();
            isLoading = false;
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                pi_progressBar1.Visibility = Visibility.Hidden;
                img_connectDeviceImage.Visibility = Visibility.Visible;
                ShowOrHideBackupBrowseButton();
            }));
        }

        private void browseBackupsButton_Click(object sender, RoutedEventArgs e)
        {
            _mainWindow.SelectBackupBrowserFromConnectDevice();
        }

        public void ShowOrHideBackupBrowseButton()
        {
            if (isLoading)
            {
                return;
            }

            // The button appears only when the shared backup item has at least one child, meaning
            // there is a backup to browse.
            if (IEBackupAccessFSI.SharedInstance.Children.Count > 0)
            {
                btn_browseBackupsButton.Visibility = Visibility.Visible;
            }
            else
            {
                btn_browseBackupsButton.Visibility = Visibility.Hidden;
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Timer timer = new Timer(3000);
            timer.Elapsed += new ElapsedEventHandler(t_Elapsed);
            timer.Enabled = true;
            timer.Start();
        }
    }
}
