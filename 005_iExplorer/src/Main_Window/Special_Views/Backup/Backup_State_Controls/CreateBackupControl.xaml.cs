/*
 * Code-behind for a backup panel with two buttons. One refreshes the free disk space reading and
 * then starts a new backup for the bound local backup item. The other opens the settings on the
 * device backups tab. The control also offers a helper that raises PropertyChanged for bindings.
 */
#region

using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Lib;

#endregion

namespace iExplorer.Main_Window.Special_Views.Backup.Backup_State_Controls{
    public partial class CreateBackupControl : UserControl, INotifyPropertyChanged{

        public CreateBackupControl(){
            this.InitializeComponent();
        }

        private void btnCreateBackup_Click(object sender, RoutedEventArgs e){
            // Disk space is refreshed before the task starts. If the data context is not an
            // IELocalBackupFSI, the null-conditional call does nothing and no backup starts.
            LowDiskSpaceMonitor.SharedInstance.UpdateAvailableDiskSpace();
            (this.DataContext as IELocalBackupFSI)?.Backup.StartNewPerformBackupTask(null);
        }

        private void btnBackupSettings_Click(object sender, RoutedEventArgs e){
            IEMainWindow.ActiveWindow.SettingsIsOpen = true;
            IEPreferences.SharedInstance.ActivateTab(IEPreferences.PrefTabs.DeviceBackups);
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName){
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null){
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

    }

}
