/*
 * Window for demo mode that tracks bytes used against a fixed 150 MB allowance and offers buttons
 * to unmount. The static ShowThreadSafe builds a fresh window and records it in _sharedInstance.
 * CloseThreadSafe clears that field only if it still points at the window being closed. BytesUsed
 * drives BytesRemaining and its formatted text through change notices.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Humanizer;

namespace iExplorer.Disk_Mounting
{
	/// <summary>
	/// Interaction logic for DiskMountDemoModeDialog.xaml
	/// </summary>
	public partial class DiskMountDemoModeDialog : Window, INotifyPropertyChanged
	{
		private static DiskMountDemoModeDialog _sharedInstance = null;
		public DiskMountDemoModeDialog()
		{
			InitializeComponent();

			// A left-button press anywhere on the window starts a drag that moves it.
			this.MouseDown += IEDiskMountDemoModeDialog_MouseDown;
		}

		private void IEDiskMountDemoModeDialog_MouseDown(object sender, MouseButtonEventArgs e)
		{
			if (e.ChangedButton == MouseButton.Left)
			{
				this.DragMove();
			}
		}

		public static DiskMountDemoModeDialog SharedInstance
		{
			get
			{
				return _sharedInstance;
			}
		}

		/// <summary>
		/// Shows this existing window without touching _sharedInstance. Any exception from Show is
		/// swallowed.
		/// </summary>
		public void _ShowThreadSafe()
		{
			Invoker.Start(() =>
			{
				try
				{
					this.Show();
				}
				catch (Exception) { }
			});
		}

		/// <summary>
		/// Each call creates a new window and overwrites _sharedInstance. A window that was
		/// recorded before is not closed here.
		/// </summary>
		public static void ShowThreadSafe()
		{
			Invoker.Start(() =>
			{
				try
				{
					_sharedInstance = new DiskMountDemoModeDialog();
					_sharedInstance.Show();
				}
				catch (Exception) { }
			});
		}

		public double BytesInDemo
		{
			get
			{
				// Humanizer uses 1024-based units, so this is 157,286,400 bytes.
				return 150.Megabytes().Bytes;
			}
		}

		double _bytesUsed = 0.0;
		public double BytesUsed
		{
			get
			{
				return _bytesUsed;
			}
			set
			{
				if (_bytesUsed == value)
					return;
				_bytesUsed = value;
				this.OnPropertyChanged("BytesRemaining");
				this.OnPropertyChanged("PrettyBytesRemaining");
				this.OnPropertyChanged("BytesUsed");
			}
		}

		public double BytesRemaining
		{
			get
			{
				return this.BytesInDemo - this.BytesUsed;
			}
		}

		public string PrettyBytesRemaining
		{
			get
			{
				// With 50 MB used this gives "100 MB".
				return this.BytesRemaining.Bytes().Humanize("#.#");
			}
		}

		private void button1_Click(object sender, RoutedEventArgs e)
		{
			DiskMount.UnmountAndShowRegDialog();
		}

		public void CloseThreadSafe()
		{
			// BeginInvoke queues the work on the window's own UI thread and returns at once.
			this.Dispatcher.BeginInvoke((Action)(() =>
			{
				// The identity check stops an older window from clearing a newer shared instance.
				if (_sharedInstance == this)
				{
					_sharedInstance = null;
				}
				if (this.IsVisible)
					this.Close();
				IEMainWindow.ActiveWindow?.ActivateThreadSafe();
			}), null);
		}

		private void Unmount_Click(object sender, RoutedEventArgs e)
		{
			// Unmounts first, then closes the window, which also reactivates the main window if
			// there is one.
			DiskMount.UnmountAll();
			this.CloseThreadSafe();
		}

		public event PropertyChangedEventHandler PropertyChanged;
		public virtual void OnPropertyChanged(string propertyName)
		{
			PropertyChangedEventHandler handler = this.PropertyChanged;
			if (handler != null)
				handler(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
