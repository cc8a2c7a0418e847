using System;
using System.Threading;
using System.Windows;

namespace iExplorer.Utilities
{
    internal partial class IEScanAllFilesDialog : Window 
    {
        public IEScanAllFilesDialog(IEFileSystemItem rootItem)
            : base()
        {
            this.InitializeComponent();
            this._parentFolderFSI = rootItem;
            this.lbl_prompt.Text = String.Format(
                "Begin scanning all files and folders in {0}? This may take a while.", rootItem.DisplayName);
        }

        #region Event handlers
        /// <summary>
        /// The button is rewired to cancel so a second click cannot start another scan thread.
        /// </summary>
        private void btn_begin_Click(object sender, RoutedEventArgs e)
        {
            this.lbl_prompt.Text = "Scanning...";
            this.progressBar.Visibility = this.Visibility;
            this.btn_begin.Content = "Cancel";
            this.btn_begin.Click -= btn_begin_Click;
            this.btn_begin.Click += cancel_Click;
            this.ResizeMode = ResizeMode.CanMinimize;
            
            this._refreshThread = new Thread(BackgroundFunc);
            this._refreshThread.Start();
        }

        /// <summary>
        /// Cancellation takes effect only when the recursion next polls ShouldCancel. The window
        /// stays open until the thread finishes.
        /// </summary>
        private void cancel_Click(object sender, RoutedEventArgs e)
        {
            this._cancel = true;
        }
        #endregion

        /// <summary>
        /// Runs off the UI thread. The cleanup is marshalled back through the Dispatcher.
        /// </summary>
        private void BackgroundFunc()
        {
            this._parentFolderFSI.RecurseRefreshAllChildren(this.ShouldCancel);
            this.Dispatcher.Invoke((Action)(() =>
            {
                // This must be cleared before MainEndRefresh, because OnClosing refuses to close
                // while it is set. _parentFolderFSI is nulled only afterwards, because RefreshUI
                // still needs it.
                this._refreshThread = null;
                this.MainEndRefresh();
                this._parentFolderFSI = null;
            }));
        }

        private void MainEndRefresh()
        {
            this.Close();
            this._parentFolderFSI.RefreshUI();
        }

        #region Shutdown stuff

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            base.OnClosing(e);

            if (this._refreshThread != null)
            {
                // If the thread is running, we can cancel the closing event
                e.Cancel = true;

                // Through testing, it was found this refresh may result in a closing exception:
                // Cannot access a disposed object.
                // Object name: 'IEDeviceConnectionObject'.

                // It was not possibly to re-start a device connection, so the only solution was to wait for the refresh to
                // finish and then dispose of the connection.
            }
        }

        private bool ShouldCancel()
        {
            return this._cancel;
        }

        #endregion

        #region Instance Variables
        private Thread _refreshThread;
        private IEFileSystemItem _parentFolderFSI;

        private bool _cancel;
        #endregion
    }
}
