/*
 * Code-behind for a user control shown for a damaged backup. Besides loading its markup, it offers
 * a helper that raises PropertyChanged with a given property name.
 */
#region

using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

#endregion

namespace iExplorer.Main_Window.Special_Views.Backup.Backup_State_Controls{

    public partial class DamagedBackupControl : UserControl, INotifyPropertyChanged{

        public DamagedBackupControl(){
            this.InitializeComponent();
        }

        private void btnCreateBackup_Click(object sender, RoutedEventArgs e){ }

        public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName){
            // The handler is copied to a local first, so a subscriber that leaves between the null
            // check and the call cannot turn it into a null call.
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null){
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

    }

}
