/*
 * Code-behind for a user control shown while a backup runs. It only loads its markup.
 */
#region

using System.Windows.Controls;

#endregion

namespace iExplorer.Main_Window.Special_Views.Backup.Backup_State_Controls{

    public partial class PerformingBackupControl : UserControl{

        public PerformingBackupControl(){
            this.InitializeComponent();
        }

    }

}
