/*
 * Modal password prompt that keeps retrying the keybag load until a password unlocks it or the
 * user closes the window. PromptForPassword shows the dialog over the active main window and
 * returns the result of the last OK click.
 */
using System;
using System.Text;
using System.Windows;

namespace iExplorer.Backup_Management.Encryption
{
    /// <summary>
    /// Interaction logic for BackupPasswordDialog.xaml
    /// </summary>
    internal partial class BackupPasswordDialog : Window
    {
        public static BackupDecryptor.KeybagLoadResult PromptForPassword(BackupDecryptor decryptor, Byte[] keybagData)
        {
            BackupPasswordDialog passwordDialog = new BackupPasswordDialog(decryptor, keybagData)
            {
                Owner = IEMainWindow.ActiveWindow
            };

            passwordDialog.ShowDialog();
            return passwordDialog.KeybagLoadResult;
        }

        private BackupDecryptor _decryptor;
        private Byte[] _keybagData;
        private BackupDecryptor.KeybagLoadResult _keybagLoadResult;

        public BackupPasswordDialog(BackupDecryptor decryptor, Byte[] keybagData)
        {
            InitializeComponent();
            _decryptor = decryptor;
            _keybagData = keybagData;
            // Closing the window without a successful attempt therefore reports InvalidPassword.
            _keybagLoadResult = BackupDecryptor.KeybagLoadResult.InvalidPassword;
        }

        public BackupDecryptor.KeybagLoadResult KeybagLoadResult
        {
            get { return _keybagLoadResult; }
        }

        /// <summary>
        /// The password is passed as UTF-8 bytes. Only InvalidPassword keeps the dialog open, with
        /// the warning shown and the text selected for retyping. Success and CouldNotReadKeybag
        /// both close it, and the caller reads which one it was.
        /// </summary>
        private void btnOK_Click(Object sender, RoutedEventArgs e)
        {
            _keybagLoadResult = _decryptor.LoadManifestKeybagData(_keybagData, Encoding.UTF8.GetBytes(pbPassword.Password));
            if (_keybagLoadResult == BackupDecryptor.KeybagLoadResult.InvalidPassword)
            {
                tbInvalidPassword.Visibility = System.Windows.Visibility.Visible;
                pbPassword.SelectAll();
                pbPassword.Focus();
                return;
            }
            DialogResult = true;
        }

        /// <summary>
        /// Hides the warning as soon as the user edits the password.
        /// </summary>
        private void pbPassword_PasswordChanged(Object sender, RoutedEventArgs e)
        {
            tbInvalidPassword.Visibility = System.Windows.Visibility.Hidden;
        }
    }
}
