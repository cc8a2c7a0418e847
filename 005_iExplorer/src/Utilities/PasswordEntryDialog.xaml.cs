using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace iExplorer.Utilities {
    /// <summary>
    /// Interaction logic for PasswordEntryDialog.xaml
    /// </summary>
    internal partial class PasswordEntryDialog : Window
    {
        public delegate bool PasswordVerifier(byte[] password);
        private readonly PasswordVerifier _verifier;

        public static bool PromptForPassword(string text, PasswordVerifier verifier) {
            var pwdDialog = new PasswordEntryDialog(text, verifier);
            pwdDialog.Owner = IEMainWindow.ActiveWindow;
            pwdDialog.ShowDialog();
            // Only a confirmed password gives true. A cancelled or closed dialog gives false.
            return pwdDialog.DialogResult ?? false;

        }
        public PasswordEntryDialog(string infoText, PasswordVerifier verifier) {
            this.InitializeComponent();
            tbDescription.Text = infoText;
            _verifier = verifier;
        }

        private void btnOK_Click(object sender, RoutedEventArgs e) {
            // The verifier runs as a task. The continuation is scheduled on the UI context because
            // it touches controls and sets DialogResult. A verifier that threw is treated as a
            // rejected password.
            var password = Encoding.UTF8.GetBytes(pbPassword.Password);
            Task.Factory.StartNew(() => _verifier(password))
                .ContinueWith(task =>
                {
                    if (task.Exception != null || !task.Result) {
                        tbInvalidPassword.Visibility = Visibility.Visible;
                        pbPassword.SelectAll();
                        pbPassword.Focus();
                    } else {
                        // Setting DialogResult closes the modal dialog.
                        DialogResult = true;
                    }
                }, TaskScheduler.FromCurrentSynchronizationContext());
        }

        private void pbPassword_PasswordChanged(object sender, RoutedEventArgs e) {
            // Editing the password hides any earlier error message.
            tbInvalidPassword.Visibility = Visibility.Hidden;
        }
    }
}
