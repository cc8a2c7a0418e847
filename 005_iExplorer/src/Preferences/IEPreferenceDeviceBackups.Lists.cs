/*
 * Fills the page's backup location list and new-backup folder from DeviceBackupUtils at
 * initialization and again after settings change.
 */
using System;
using System.Windows;

namespace iExplorer.Preferences
{
	// Shows the backup locations of DeviceBackupUtils, again each time their settings change.
	public partial class IEPreferenceDeviceBackups
	{
		protected override void OnInitialized(EventArgs e)
		{
			base.OnInitialized(e);
			ShowLocations();
			// Any setting change triggers this, not only backup ones, and it may fire off the UI
			// thread. BeginInvoke runs ShowLocations on the page's dispatcher.
			Properties.Settings.Default.PropertyChanged += (s, a) => Dispatcher.BeginInvoke(new Action(ShowLocations));
		}

		void ShowLocations()
		{
			ic_SearchPaths.ItemsSource = DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths;
			// A null folder shows placeholder text instead.
			tb_NewBackupDirectory.Text = DeviceBackupUtils.SharedInstance.CreateNewBackupRootDirectory ?? "(the default backup folder)";
		}
	}
}
