/*
 * Preferences page for media transfers: a destination directory and a file path format. The
 * constructor loads both from application settings into text boxes. If the stored directory is
 * empty, it first writes the iTunes Media folder under My Music back to the settings and saves.
 * Edits stay in the text boxes until SavePreferences writes both values and saves.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using iExplorer.Actions;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEPreferenceTransfer.xaml
    /// </summary>
    internal partial class IEPreferenceTransfer : System.Windows.Controls.UserControl
    {
        public IEPreferenceTransfer()
        {
            InitializeComponent();

            // Initialize current preference settings
            InitializeCurrentTransferSettings();
        }

        /// <summary>
        /// Resets only the text boxes. Nothing is stored until SavePreferences runs.
        /// </summary>
        public void RestoreDefaults()
        {
            var itunesPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyMusic), "iTunes\\iTunes Media");
            tb_MediaTransferDirectory.Text = itunesPath;
            // The path format is rebuilt from the $ placeholders described in the trailing
            // comment.
            tb_MediaTransferFilePathFormat.Text = "\\$a\\$b\\$n $t"; // \Artist\Album\Track Title
        }

        private void InitializeCurrentTransferSettings()
        {
            // For some reason, the MediaTransferDirectory setting gets reset sometimes even though
            // it was working in a previous version
            // If it's empty, just set it to the default value instead
            if (String.IsNullOrEmpty(Properties.Settings.Default.MediaTransferDirectory))
            {
                // Same default path that RestoreDefaults puts into the text box.
                string itunesPath = Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.MyMusic),
                    "iTunes\\iTunes Media");
                Properties.Settings.Default.MediaTransferDirectory = itunesPath;
                Properties.Settings.Default.Save();          
            }
            
            tb_MediaTransferDirectory.Text = Properties.Settings.Default.MediaTransferDirectory;
            tb_MediaTransferFilePathFormat.Text = Properties.Settings.Default.MediaTransferFilePathFormat;
        }

        public void SavePreferences()
        {
            Properties.Settings.Default.MediaTransferDirectory = tb_MediaTransferDirectory.Text;
            Properties.Settings.Default.MediaTransferFilePathFormat = tb_MediaTransferFilePathFormat.Text;
            Properties.Settings.Default.Save();
        }

        /// <summary>
        /// Lets the user pick a folder. Cancelling the dialog leaves the text box unchanged.
        /// </summary>
        private void btn_ChangeMediaDirectory_Click(object sender, RoutedEventArgs e)
        {
            var folderBrowserDialog = new FolderBrowserDialog();
            folderBrowserDialog.Description = "Select a directory for media transfers (music, TV shows, etc.)";
            DialogResult result = folderBrowserDialog.ShowDialog();

            if(result == System.Windows.Forms.DialogResult.OK)
            {
                // A folder that MPUtilities reports as read-only triggers a warning and is
                // rejected, so the previous directory stays in the text box.
                bool fileIsReadOnly = MPUtilities.IsFileReadOnly(folderBrowserDialog.SelectedPath);
                if(fileIsReadOnly)
                {
                    System.Windows.MessageBox.Show(
                        string.Format("You do not have the necessary permissions to write to '{0}'.", folderBrowserDialog.SelectedPath),
                        "Warning",
                        System.Windows.MessageBoxButton.OK,
                        System.Windows.MessageBoxImage.Exclamation);

                    return; //do nothing
                }

                tb_MediaTransferDirectory.Text = folderBrowserDialog.SelectedPath;
            }
        }

    }
}
