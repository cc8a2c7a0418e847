using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
    // A basic replacement for the standard message box that matches iExplorer 3.4's UI
    // Usage:
    //  MPMessageBox msgBox = new MPMessageBox();
    //  msgBox.MessageHeaderText = "Blah"; msgBox.MessageBodyText = "Something happened"
    //  msgBox.LeftButtonText = "No Way!"; msgBox.RightButtonText = "OK"
    //  msgBox.DontShowText = "Don't show this again"
    //  msgBox.Display();
    //  if (msgBox.IsDontShowChecked) {...}
    //  switch(msgBox.Result) {
    //          case MPMessageBox.UserResponse.LeftButton: break;
    //          case MPMessageBox.UserResponse.RightButton: break; }
    internal partial class MPMessageBox : System.Windows.Window
    {
        // PN: 3060
        // Used to determine which button closed the window
        public enum UserResponse { LeftButton, RightButton }

        // Our public properties
        //------------------------
        public string MessageHeaderText
        { get { return tb_MessageHeader.Text; }
          // The stored text always ends with a newline, so reading this back returns the set value
          // plus "\n"; setting null stores just "\n".
          set { tb_MessageHeader.Text = value + "\n"; } }

        public string MessageBodyText
        { get { return tb_MessageBody.Text; }
            // PN: 3138
          set{ 
                // A null body becomes empty rather than reaching TrimStart, and leading and
                // trailing line breaks are stripped so the body sits directly under the header,
                // e.g. "\r\nDone\n" shows as "Done".
                string sourceText = value;
                if (sourceText == null)
                    sourceText = "";
                sourceText = sourceText.TrimStart(new char[] { '\r', '\n' });
                sourceText = sourceText.TrimEnd(new char[] { '\r', '\n' });
                
                tb_MessageBody.Text = sourceText;
                } }

        public string LeftButtonText
        { get { return btn_LeftButton.Content.ToString(); }
          set { btn_LeftButton.Content = value; } }

        public string RightButtonText
        { get { return btn_RightButton.Content.ToString(); }
          set { btn_RightButton.Content = value; } }

        public bool LeftButtonVisibility
        { get { return btn_LeftButton.IsVisible; }
          set { 
                    if(value)
                        btn_LeftButton.Visibility = Visibility.Visible;
                    else btn_LeftButton.Visibility = Visibility.Collapsed; } }
        
        public bool RightButtonVisibility
        { get { return btn_RightButton.IsVisible; }
          set { if(value)
                    btn_RightButton.Visibility = Visibility.Visible;
                else btn_RightButton.Visibility = Visibility.Collapsed; } }

        public void LeftButtonFocus()
        { btn_LeftButton.Focus(); }

        public void RightButtonFocus()
        { btn_RightButton.Focus(); }

        public string DontShowText
        {
            // A hidden box reports null, so null means "no checkbox" both when reading and when
            // writing this property.
            get { return (this.chbx_dontShowAgain.Visibility == Visibility.Visible ? this.chbx_dontShowAgain.Content.ToString() : null); }
            set
            {
                // Setting null hides the checkbox instead of showing an empty one; any other
                // string, even an empty one, shows it.
                if (value == null)
                {
                    this.chbx_dontShowAgain.Visibility = Visibility.Collapsed;
                }
                else
                {
                    this.chbx_dontShowAgain.Visibility = Visibility.Visible;
                    this.chbx_dontShowAgain.Content = value;
                }
            }
        }
        public bool IsDontShowChecked
        {
            // The XAML and the DontShowText setter use Collapsed, never Hidden, so this check does
            // not fire for them and the checked state is read even while the box is collapsed.
            get { return (this.chbx_dontShowAgain.Visibility == Visibility.Hidden ? false : this.chbx_dontShowAgain.IsChecked.GetValueOrDefault()); }
        }

        /// <summary>
        /// With no button pressed yet, the result reads as the left button, so callers cannot tell
        /// "no answer" from a left-button click.
        /// </summary>
        public UserResponse Result
        { get { return this._result.HasValue ? this._result.Value : UserResponse.LeftButton; } }
        //------------------------

        // The result - do we have a value?
        UserResponse? _result = null;

        //=================================================================================================
        // Construction
        //-------------
        public MPMessageBox()
        {
            this.InitializeComponent();
            // Keeps the box above other windows so a modal prompt cannot end up behind the main
            // window.
            Topmost = true; // Throw this barn over the rainbow!
        }

        //=================================================================================================
        // PN: 3060
        // Shows this message box, waiting for a result from the user, as modal
        public void Display()
        {
            // The handler is attached only for the modal call and removed afterwards, so a later
            // Close() from code outside Display() is not blocked by a missing result.
            Closing += this.CancelEventHandler;
            ShowDialog();
            Closing -= this.CancelEventHandler;
        }

        //=================================================================================================
        // Shows this message box, waiting for a result from the user, as modal overlaying the main window
        public void ShowAsModal()
        {
            // IMPORTANT!
            // We need content to null out before showing the modal dialog.  Otherwise the content area
            // is still the child of this window and placing it into the modal dialog will result in an
            // 'Element is already the child of another element' exception.
            Content = null;

            // With no active main window the content is already detached and nothing is shown.
            if (IEMainWindow.ActiveWindow != null)
                IEMainWindow.ActiveWindow.ieModalDialog1.ShowCustomDialog(grid_ContentArea, btn_RightButton, false);
        }

        //=================================================================================================
        // When a window closes in Windows (say it was programmatically closed) then it generates
        // this event prior to closing.  If a button set a result, we let the window close.
        // But if there is no result it means the user closed the window directly by
        // clicking the close X in the top right or by some other method.
        // In this case, we need to ensure that we do not allow the window to close!
        private void CancelEventHandler(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Only a button click sets _result, so the close box and Alt+F4 are refused and the
            // dialog always ends with a recorded choice.
            if (_result == null)
                e.Cancel = true;
        }

        //=================================================================================================
        // Button Events
        //--------------
        private void btn_right_Click(object sender, RoutedEventArgs e)
        {
            // The result must be set before Close(), since the Closing handler cancels any close
            // while the result is still null.
            _result = UserResponse.RightButton;
            Close();
        }

        private void btn_left_Click(object sender, RoutedEventArgs e)
        {
            // Same order as the right button: set the result first or the close is cancelled.
            _result = UserResponse.LeftButton;
            Close();
        }
    }
}
