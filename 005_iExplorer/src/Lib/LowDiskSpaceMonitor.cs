/*
 * Tracks free space on the drive holding the user's application-data folder. It raises change
 * notifications and one-time warnings when the space crosses thresholds. A static timer refreshes
 * the shared instance 10 seconds after the type is initialized and then every minute.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Humanizer;
using Humanizer.Bytes;
using System.IO;
using System.Threading;

namespace iExplorer.Lib
{
	public class LowDiskSpaceMonitor : INotifyPropertyChanged
	{
		public static LowDiskSpaceMonitor SharedInstance = new LowDiskSpaceMonitor();

		/// <summary>
		/// Starts at 100 TB, so neither flag is true before the first measurement.
		/// </summary>
		private ByteSize _availableDiskSpace = 100.Terabytes();
		public ByteSize AvailableDiskSpace
		{
			get => this._availableDiskSpace;
			set
			{
				if (EqualityComparer<ByteSize>.Default.Equals(this._availableDiskSpace, value))
					return;
				this._availableDiskSpace = value;
				this.OnPropertyChanged(nameof (DiskSpaceIsLow));
				this.OnPropertyChanged(nameof (DiskIsFull));
				this.OnPropertyChanged(nameof (AvailableDiskSpace));
			}
		}

		public bool DiskSpaceIsLow => this.AvailableDiskSpace < 1.Gigabytes();

		public bool DiskIsFull => this.AvailableDiskSpace < 100.Megabytes();

		public void UpdateAvailableDiskSpace()
		{
			lock (this)
			{
				var directoryRoot = Directory.GetDirectoryRoot(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
				var diskSpaceIsLow = this.DiskSpaceIsLow;
				var diskIsFull = this.DiskIsFull;
				try
				{ 
					// If DriveInfo fails, the exception is swallowed and the previous value stays.
					this.AvailableDiskSpace = new DriveInfo(directoryRoot).AvailableFreeSpace.Bytes();
				}
				catch
				{ }

				// Warns only on a transition, comparing against flags captured before the update.
				// Dropping from 2 GB to 50 MB shows only the full message, since the low check is
				// an else branch.
				if (!diskIsFull && this.DiskIsFull)
				{
					Snack.QueueMessage("Your local disk is full. iExplorer may not function properly.", false);
				}
				else if (!diskSpaceIsLow && this.DiskSpaceIsLow)
				{
					Snack.QueueMessage("Your local disk is low on disk space. iExplorer may not function properly.", false);
				}
			}
		}

		private static Timer TimerObj = new Timer(o =>
		{
			SharedInstance.UpdateAvailableDiskSpace();
		}, null, (int)10.Seconds().TotalMilliseconds, (int)1.Minutes().TotalMilliseconds);

		public event PropertyChangedEventHandler PropertyChanged;

		public virtual void OnPropertyChanged(string propertyName)
		{
			this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
