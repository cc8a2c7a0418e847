/*
 * A password panel for a local backup item that needs a password before it can be read. The bound
 * item is read from the data context through the UI thread, so background work can reach it.
 * Entering a password, by button or Enter key, checks it on a background task. A wrong password
 * raises an error flag, which clears on the next edit in the box. A right one removes the panel,
 * marks the item's children for reloading and refreshes the view.
 */
#region

using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

#endregion

namespace iExplorer.Main_Window.Special_Views.Backup.Backup_State_Controls{
    public partial class EncryptedBackupControl : UserControl, INotifyPropertyChanged{

        private bool _invalidPasswordTextIsVisibile;

        public bool InvalidPasswordTextIsVisibile {
            get { return this._invalidPasswordTextIsVisibile; }

            set {
                // Notices fire only on a real change. For example, setting true while the value is
                // already true raises nothing.
                if (_invalidPasswordTextIsVisibile != value){
                    this._invalidPasswordTextIsVisibile = value;
                    this.OnPropertyChanged("InvalidPasswordTextIsVisibile");
                }
            }
        }

        /// <summary>
        /// This is false when no item is bound, because the null-conditional chain yields null and
        /// the ?? falls back to false.
        /// </summary>
        public bool IsOpen { get { return LocalBackupFSI?.Backup.RequiresPassword ?? false; } }

        public IELocalBackupFSI LocalBackupFSI {
            get {
                IELocalBackupFSI rtn = null;
                // Dispatcher.Invoke lets background tasks, such as the password check, read the
                // data context, which belongs to the UI thread. When called on the UI thread, it
                // runs at once.
                this.Dispatcher.Invoke(() => { rtn = this.DataContext as IELocalBackupFSI; });
                return rtn;
            }
        }

        public static EncryptedBackupControl SharedInstance { get; private set; }

        public bool IsActive { get { return LocalBackupFSI?.Backup?.RequiresPassword == true; } }

        public EncryptedBackupControl(){
            // Each new instance replaces the static reference, so it always points at the most
            // recently constructed control.
            SharedInstance = this;
            this.InitializeComponent();
        }

        private void Backup_PropertyChanged(object sender, PropertyChangedEventArgs e){
            // A change of RequiresPassword is passed on as a change of IsOpen, because IsOpen is
            // computed from it and has no notice of its own.
            if (e.PropertyName == "RequiresPassword"){
                this.OnPropertyChanged("IsOpen");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public void OnPropertyChanged(string name){
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        private void ShowEncryptedBackupMessage(){
            var unsuppText = "This backup was created using encryption that iExplorer cannot yet decrypt. To view the contents of this device, please create an unencrypted backup of it or simply follow these steps:\n\n1. Open iTunes\n2. Select your iOS device\n3. Uncheck 'Encrypt iPhone Backup'\n4. Click 'Back Up Now'\n5. Restart iExplorer";
            MessageBox.Show(unsuppText, "Cannot open encrypted backup");
        }

        private void btnDecryptBackup_Click(object sender, RoutedEventArgs e){
            DecryptBackupWithPassword(this.pbPassword.Password);
            e.Handled = true;
        }

        private void DecryptBackupWithPassword(string pw){

            try{

                System.Threading.Tasks.Task.Factory.StartNew(() => {
                    // A right password lists the backup again and takes this entry off the view.
                    var fsi = LocalBackupFSI;
                    // The check runs on the background task. On failure the flag is set from that
                    // thread and the task ends with false, leaving the panel in place.
                    if (!fsi.Backup.VerifyPassword(pw)) { InvalidPasswordTextIsVisibile = true; return false; }
                    // Removing the panel from its parent changes the visual tree, so it must run
                    // on the UI thread.
                    this.Dispatcher.Invoke(() => (this.Parent as Panel)?.Children.Remove(this));
                    // The data items (contacts, messages, ...) that loaded while the backup was
                    // locked read nothing: they load again when next opened, the shown one now.
                    foreach (var item in fsi.Children.ToList()) item.ChildrenLoadingStatus = IEFSIChildrenLoadingStatus.NotLoaded;
                    fsi.fsi_BackupExplorer.RefreshChildren();
                    var shown = FileSystemItem.ActiveFSI;
                    shown?.LoadChildrenIfNeeded();
                    // BeginInvoke queues the view update without blocking the task. The active
                    // item was captured before this call, so the update targets the item that was
                    // active at that moment.
                    this.Dispatcher.BeginInvoke((Action)(() => MainTabControl.SharedInstance?.updateCenterContentAreaWithFSI(shown)));
                    return true;
                });
            } catch (Exception ex){
                Snack.QueueMessage(ex, true);
            }
        }

        private void pbPassword_PasswordChanged(object sender, RoutedEventArgs e){
            // Any edit to the password hides the wrong-password notice until the next failed
            // check.
            this.InvalidPasswordTextIsVisibile = false;
        }

        private void pbPassword_KeyDown(object sender, KeyEventArgs e){ }

        private void Grid_MouseDown(object sender, MouseButtonEventArgs e){
            this.pbPassword.Focus();

        }

        public bool CapsLockToggled {
            get {
                // The whole key state is compared with Toggled. So this is true only when Caps
                // Lock is toggled on and not being held down at that moment, since held and
                // toggled together is a different value.
                var capsLockOn = Keyboard.GetKeyStates(Key.CapsLock) == KeyStates.Toggled;
                return capsLockOn;
            }
        }

        private void pbPassword_PreviewKeyDown(object sender, KeyEventArgs e){
            // The preview event sees Enter before the password box does. Marking it handled stops
            // it from going any further.
            if (e.Key == Key.Enter){
                DecryptBackupWithPassword(this.pbPassword.Password);
                e.Handled = true;
            }
        }

        private void pbPassword_PreviewKeyUp(object sender, KeyEventArgs e){
            // Every key release re-raises CapsLockToggled, so a bound Caps Lock hint re-reads the
            // key state after each press.
            this.OnPropertyChanged("CapsLockToggled");
        }

    }

}
