/*
 * Backs a topmost dialog with a header line, a body text, two buttons and an optional
 * don't-show-again checkbox, each exposed through a property that reads or writes the named XAML
 * element. Display shows it with ShowDialog and, unless allowClose is true, cancels each close
 * attempt until a button click records a response. Each button handler stores its UserResponse in
 * _result before closing, so Result and NullableResult report which button ended the dialog.
 * ShowAsModal instead hands the content grid to IEMainWindow.ShowCustomModal.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;

namespace iExplorer
{
    public partial class MPMessageBox : Window
    {
        public string MessageHeaderText
        {
            get
            {
                return tb_MessageHeader.Text;
            }
            set
            {
                // A newline is appended, so reading the header back returns the text plus "\n".
                tb_MessageHeader.Text = value + "\n";
            }
        }

        public string MessageBodyText
        {
            get
            {
                return tb_MessageBody.Text;
            }
            set
            {
                String s = value;
                if (s == null)
                    s = "";

                // Only carriage returns and line feeds are trimmed from the ends, e.g.
                // "\r\nSaved\n" becomes "Saved"; spaces and inner line breaks stay, and null
                // becomes an empty string.
                s = s.TrimStart(new char[] { '\r', '\n' });
                s = s.TrimEnd(new char[] { '\r', '\n' });

                tb_MessageBody.Text = s;
            }
        }

        public String LeftButtonText
        {
            get { return btn_LeftButton.Content.ToString(); }
            set { btn_LeftButton.Content = value; }
        }

        public String RightButtonText
        {
            get { return btn_RightButton.Content.ToString(); }
            set { btn_RightButton.Content = value; }
        }

        /// <summary>
        /// Hidden keeps the button's layout space. The getter reads IsVisible, which is also false
        /// while the window is not shown, so it can differ from what was last set.
        /// </summary>
        public bool LeftButtonVisibility
        {
            get { return btn_LeftButton.IsVisible; }
            set
            {
                if (value)
                    btn_LeftButton.Visibility = Visibility.Visible;
                else
                    btn_LeftButton.Visibility = Visibility.Hidden;
            }
        }

        public bool RightButtonVisibility
        {
            get { return btn_RightButton.IsVisible; }
            set
            {
                if (value)
                    btn_RightButton.Visibility = Visibility.Visible;
                else
                    btn_RightButton.Visibility = Visibility.Hidden;
            }
        }

        public void LeftButtonFocus()
        {
            btn_LeftButton.Focus();
        }

        public void RightButtonFocus()
        {
            btn_RightButton.Focus();
        }

        /// <summary>
        /// Null hides the checkbox; the getter returns null while it is hidden and the content text
        /// otherwise.
        /// </summary>
        public String DontShowText
        {
            get
            {
                if (chbx_dontShowAgain.Visibility == Visibility.Visible)
                    return chbx_dontShowAgain.Content.ToString();
                else
                    return null;
            }
            set
            {
                if (value == null)
                    chbx_dontShowAgain.Visibility = Visibility.Hidden;
                else
                {
                    chbx_dontShowAgain.Visibility = Visibility.Visible;
                    chbx_dontShowAgain.Content = value;
                }
            }
        }

        public bool IsDontShowChecked
        {
            get
            {
                // A hidden checkbox always reads as unchecked, whatever its stored state.
                if (chbx_dontShowAgain.Visibility == Visibility.Hidden)
                    return false;

                return chbx_dontShowAgain.IsChecked.GetValueOrDefault();
            }
        }

        public enum UserResponse
        {
            LeftButton, RightButton
        };

        private UserResponse? _result = null;

        /// <summary>
        /// Falls back to LeftButton when no button was pressed, which can only happen if closing
        /// was allowed; NullableResult tells the two cases apart.
        /// </summary>
        public UserResponse Result
        {
            get
            {
                if (_result != null)
                    return (UserResponse)_result;
                return UserResponse.LeftButton;
            }
        }

        public UserResponse? NullableResult
        {
            get
            {
                return _result;
            }
        }

        public MPMessageBox()
        {
            InitializeComponent();
            this.Topmost = true;
        }

        public void Display(bool allowClose = false)
        {
            // The cancel handler is attached only around ShowDialog, which blocks until the window
            // closes, so later Close calls on the same window are not refused.
            if (!allowClose)
                Closing += CancelEventHandler;

            ShowDialog();

            if (!allowClose)
                Closing -= CancelEventHandler;
        }

        public void ShowAsModal()
        {
            // Clearing Content detaches grid_ContentArea from this window, since a WPF element can
            // have only one parent, before it is handed to the main window.
            this.Content = null;
            iExplorer.IEMainWindow.ShowCustomModal(grid_ContentArea, this.btn_RightButton, false);
        }

        private void CancelEventHandler(object sender, CancelEventArgs e)
        {
            // Button handlers set _result before calling Close, so their close passes, while
            // closing through the title bar or Alt+F4 is refused.
            if (_result == null)
                e.Cancel = true;
        }

        private void btn_right_Click(object sender, RoutedEventArgs e)
        {
            this._result = UserResponse.RightButton;
            this.Close();
        }

        private void btn_left_Click(object sender, RoutedEventArgs e)
        {
            this._result = UserResponse.LeftButton;
            this.Close();
        }
    }
}
