/*
 * Backs the media-transfer preferences tab: on construction it fills in an empty
 * MediaTransferDirectory with the iTunes Media folder under the user's Music folder and saves it,
 * and its folder button lets the user pick a different directory.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using iExplorer.Properties;
using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEPreferenceTransfer.xaml
	/// </summary>
	public partial class IEPreferenceTransfer : System.Windows.Controls.UserControl
	{
		public IEPreferenceTransfer()
		{
			InitializeComponent();
			InitializeCurrentTransferSettings();
		}

		public void RestoreDefaults()
		{
			// Same default path as the first-run setup; the path format setting is reset through
			// MPUtilities.
			Settings.Default.MediaTransferDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyMusic), "iTunes\\iTunes Media");
			MPUtilities.RestoreDefaultValueForSetting("MediaTransferFilePathFormat");
		}

		private void InitializeCurrentTransferSettings()
		{
			// Errors while reading or saving settings are passed to Snack.QueueMessage instead of
			// escaping the constructor.
			try
			{
				// default values
				if (string.IsNullOrEmpty(Settings.Default.MediaTransferDirectory))
				{
					Settings.Default.MediaTransferDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyMusic), "iTunes\\iTunes Media");
					Settings.Default.Save();
				}
			}
			catch (Exception e)
			{
				Snack.QueueMessage(e, true);
			}
		}

		private void btn_ChangeMediaDirectory_Click(object sender, RoutedEventArgs e)
		{
			var dialog = new FolderBrowserDialog { Description = "Select a directory for media transfers (music, TV shows, etc.)" };
			var res = dialog.ShowDialog();
			if (res != System.Windows.Forms.DialogResult.OK)
			{
				return;
			}

			// validate
			var folder = new FileInfo(dialog.SelectedPath);
			// A read-only result shows a warning and keeps the previous directory; a cancelled
			// dialog also leaves it unchanged.
			if (folder.IsReadOnly)
			{
				System.Windows.MessageBox.Show($"You do not have the necessary permissions to write to '{dialog.SelectedPath}'.", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning);
				return;
			}

			Settings.Default.MediaTransferDirectory = dialog.SelectedPath;
		}
	}
}
