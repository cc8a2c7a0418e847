/*
 * Code-behind for a user control that only loads its markup.
 */
#region

using System.Windows.Controls;

#endregion

namespace iExplorer.Main_Window.Special_Views.Backup.Backup_State_Controls{

    public partial class BackupStateManager : UserControl{

        public BackupStateManager(){
            this.InitializeComponent();
        }

    }

}
