/*
 * Panel for an older backup. One button asks the user to confirm and then starts a backup into the
 * folder that holds the existing one. The other hides the old-backup message by setting a flag on
 * the bound backup.
 */
#region

using System.Windows;
using System.Windows.Controls;
using iExplorer.Lib;
using iExplorer.Utilities.Alert;

#endregion

namespace iExplorer.Main_Window.Special_Views.Backup.Backup_State_Controls{

    public partial class UpdateOldBackupControl : UserControl{

        public UpdateOldBackupControl(){
            this.InitializeComponent();
        }

        private async void btnCreateBackup_Click(object sender, RoutedEventArgs e){

            LowDiskSpaceMonitor.SharedInstance.UpdateAvailableDiskSpace();

            // A ShowAsync result of 0 is taken as confirmation, and any other result leaves the
            // backup alone. The device name falls back to a placeholder when no backup is bound.
            if (await new Alert{ Title = "Update Backup", Text = $"Start updating the backup for '{((this.DataContext as IELocalBackupFSI)?.Backup?.DeviceName ?? "[iOS Device]")}'?  This process may take several minutes.", ShowCancelButton = true }.ShowAsync() == 0){
                var backup = (this.DataContext as IELocalBackupFSI)?.Backup;
                // GetDirectoryName gives the folder containing the backup's location, and that
                // folder is what the new task receives.
                backup?.StartNewPerformBackupTask(System.IO.Path.GetDirectoryName(backup.Location));
            }
        }

        private void Dismiss_Click(object sender, RoutedEventArgs e){
            var backup = (this.DataContext as IELocalBackupFSI)?.Backup;
            if (backup == null){
                return;
            }
            // Nothing happens when no backup is bound. Otherwise only the flag changes, and the
            // backup itself is left untouched.
            backup.HideOldBackupMessage = true;
            return;
        }

    }

}
