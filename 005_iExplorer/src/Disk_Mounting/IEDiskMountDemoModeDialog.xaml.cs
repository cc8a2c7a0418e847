using System;
using Microsoft.Win32;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;


namespace iExplorer.Disk_Mounting
{
	/// <summary>
	/// Shows a pop up dialog 
	/// </summary>
	internal partial class IEDiskMountDemoModeDialog : Window
	{
        #region Fields (2) 

        private static IEDiskMountDemoModeDialog _sharedInstance;

        string bytesRemainString = "150.0";

        #endregion Fields 

		#region Constructors (1) 

        /// <summary>
        /// Initializes a new instance of the <see cref="IEDiskMountDemoModeDialog"/> class.
        /// </summary>
		public IEDiskMountDemoModeDialog()
		{
			this.InitializeComponent();
            
			// The window has no title bar (WindowStyle None), so a left-button drag anywhere moves
			// it.
			this.MouseDown += new MouseButtonEventHandler(IEDiskMountDemoModeDialog_MouseDown);
		}

		#endregion Constructors 
		
		#region Methods (6) 

        /// <summary>
        /// Handles the MouseDown event of the IEDiskMountDemoModeDialog control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Input.MouseButtonEventArgs"/> instance containing the event data.</param>
		void IEDiskMountDemoModeDialog_MouseDown(object sender, MouseButtonEventArgs e)
		{
			if (e.ChangedButton == MouseButton.Left)
			{
				DragMove();
			}
		}

        /// <summary>
        /// This object manages itself by referencing a static instance of itself.
        /// This method returns that instance and retains the window state.
        /// </summary>
        /// <returns>The shared demo mode dialog</returns>
        public static IEDiskMountDemoModeDialog SharedInstance()
        {
            
            // WPF windows belong to the thread that creates them, so construction is marshalled
            // onto a UI dispatcher. If no dispatcher is found, this returns null.
            if (_sharedInstance == null)
            {
                System.Windows.Threading.Dispatcher UIThread = null;
                if (IEMainWindow.ActiveWindow != null)
                {
                    UIThread = IEMainWindow.ActiveWindow.Dispatcher;
                }
                else
                {
                    UIThread = System.Windows.Application.Current.Dispatcher;
                }

                if (UIThread != null)
                {
                    UIThread.Invoke(new Action(() =>
                    {
                        _sharedInstance = new IEDiskMountDemoModeDialog();
                    }));
                }

            }

            return _sharedInstance;
        }

        /// <summary>
        /// Updates the total MBs used.
        /// </summary>
        /// <param name="totalBytesUsed">The total bytes used.</param>
        public void UpdateTotalMBsUsed(UInt64 totalBytesUsed)
        {
            // Invoke blocks the calling thread until the label update has run on the window's
            // thread.
            Dispatcher.Invoke(
                new Action(() =>
                {
                    // 157286400 is 150 × 1048576, the trial allowance in bytes. For example,
                    // 52428800 bytes used (50 MB) gives 100.0.
                    var res = (157286400UL - totalBytesUsed) / 1048576.0;
                    string bytesRemain = res.ToString("0.0");

                    // Within the last 1 MB the label shows 0.0. This also covers usage above the
                    // allowance, where the unsigned subtraction above would wrap to a huge value.
                    if (totalBytesUsed > 157286400UL - 1048576 ) //can only write 1MB
                    {
                        bytesRemain = "0.0";
                    }

                    // The window is re-shown only when the displayed text changes. The starting
                    // "150.0" matches the label's initial content, so an update with nothing used
                    // leaves the window hidden.
                    if (bytesRemain != bytesRemainString)
                    {
                        bytesRemainString = bytesRemain;

                       
                        lbl_reaminingMBs.Content = String.Format("{0} MB Remaining in Demo", bytesRemain);

                        if (!App.IsSilentMode && _sharedInstance != null)
                        {
                            _sharedInstance.Show();
                        }
                    }
                }
            ));
        }

        /// <summary>
        /// Updates the total MBs used in shared instance.
        /// </summary>
        /// <param name="totalBytesUsed">The total bytes used.</param>
		public static void UpdateTotalMBsUsedInSharedInstance(UInt64 totalBytesUsed)
		{
			IEDiskMountDemoModeDialog instance = IEDiskMountDemoModeDialog.SharedInstance();

			// The instance is null when no dispatcher was available.
			if( instance != null )
			{
				instance.UpdateTotalMBsUsed(totalBytesUsed);
			}
		}

        /// <summary>
        /// Handles the Click event of the button1 control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.RoutedEventArgs"/> instance containing the event data.</param>
		private void button1_Click(object sender, RoutedEventArgs e)
		{
            IEMountDevice.UnmountAndShowRegDialog();
		}

        /// <summary>
        /// Closes the thread safe.
        /// </summary>
        public void CloseThreadSafe()
        {
            // BeginInvoke does not wait, so this can be called from any thread without blocking on
            // the UI.
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                // The field is cleared before Close so the next SharedInstance call builds a new
                // window, since a closed WPF window cannot be shown again.
                _sharedInstance = null;
                this.Close();
            }));
        }

		#endregion Methods 
	}
}
