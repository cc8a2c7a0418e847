using System;
using System.ComponentModel;
using System.Deployment.Application;
using System.Windows;
using SharpRaven.Data;
using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// Updates of the app through its ClickOnce deployment: silently at start (when the setting
	/// CheckForUpdatesAtStartup is on) and on demand from the main window's menu. A copy that
	/// was not installed by ClickOnce has nothing to update from.
	/// </summary>
	public static class AppUpdater
	{
		static bool _busy;

		/// <summary>
		/// At start: checks in the background; an update found is downloaded and applies at the
		/// next start.
		/// </summary>
		public static void InstallSilentUpdateAsync()
		{
			try
			{
				if (_busy || !Properties.Settings.Default.CheckForUpdatesAtStartup || !ApplicationDeployment.IsNetworkDeployed)
					return;

				var deployment = ApplicationDeployment.CurrentDeployment;
				_busy = true;
				deployment.CheckForUpdateCompleted += (sender, e) =>
				{
					if (e.Error != null || e.Cancelled || !e.UpdateAvailable)
					{
						_busy = false;
						if (e.Error != null) e.Error.CaptureException(ErrorLevel.Warning);
						return;
					}
					deployment.UpdateCompleted += (s, u) =>
					{
						_busy = false;
						if (u.Error != null) u.Error.CaptureException(ErrorLevel.Warning);
						else Snack.QueueMessage("iExplorer " + e.AvailableVersion + " will be used the next time iExplorer starts.", false);
					};
					deployment.UpdateAsync();
				};
				deployment.CheckForUpdateAsync();
			}
			catch (Exception ex)
			{
				_busy = false;
				ex.CaptureException(ErrorLevel.Warning);
			}
		}

		/// <summary>
		/// From the menu: checks now and tells the user what it found; an update found is
		/// installed when the user agrees (a required one without asking), then the app restarts.
		/// </summary>
		public static void InstallUpdateSyncWithInfo()
		{
			if (!ApplicationDeployment.IsNetworkDeployed)
			{
				MessageBox.Show("This copy of iExplorer was not installed by its web installer, so it cannot update itself. Install the newest version from the iExplorer website.",
					"Check for Updates", MessageBoxButton.OK, MessageBoxImage.Information);
				return;
			}
			if (_busy)
			{
				MessageBox.Show("iExplorer is already checking for an update.", "Check for Updates");
				return;
			}

			var deployment = ApplicationDeployment.CurrentDeployment;
			UpdateCheckInfo info;
			try
			{
				info = deployment.CheckForDetailedUpdate();
			}
			catch (DeploymentDownloadException ex)
			{
				MessageBox.Show("The new version of iExplorer cannot be downloaded at this time. \n\nPlease check your network connection, or try again later. Error: " + ex.Message, "Check for Updates");
				return;
			}
			catch (InvalidDeploymentException ex)
			{
				MessageBox.Show("Cannot check for a new version of iExplorer. The deployment is corrupt. Please reinstall iExplorer and try again. Error: " + ex.Message, "Check for Updates");
				return;
			}
			catch (InvalidOperationException ex)
			{
				MessageBox.Show("iExplorer cannot be updated. It is likely not a ClickOnce application. Error: " + ex.Message, "Check for Updates");
				return;
			}

			if (!info.UpdateAvailable)
			{
				MessageBox.Show("You are running the newest version of iExplorer (" + App.VersionString + ").", "Check for Updates");
				return;
			}

			if (!info.IsUpdateRequired)
			{
				var answer = MessageBox.Show("iExplorer " + info.AvailableVersion + " is available. Would you like to update now?",
					"Update Available", MessageBoxButton.OKCancel);
				if (answer != MessageBoxResult.OK)
					return;
			}
			else
			{
				MessageBox.Show("iExplorer " + info.AvailableVersion + " is a required update. It will now be installed and iExplorer restarted.",
					"Update Available", MessageBoxButton.OK, MessageBoxImage.Information);
			}

			try
			{
				_busy = true;
				deployment.Update();
				MessageBox.Show("iExplorer has been updated and will now restart.", "Check for Updates");
				System.Windows.Forms.Application.Restart();
				Application.Current.Shutdown();
			}
			catch (DeploymentDownloadException ex)
			{
				MessageBox.Show("Cannot install the newest version of iExplorer. \n\nPlease check your network connection, or try again later. Error: " + ex.Message, "Check for Updates");
			}
			finally
			{
				_busy = false;
			}
		}
	}
}
