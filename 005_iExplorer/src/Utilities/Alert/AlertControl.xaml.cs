/*
 * Shows an Alert's content inside the main window and reports which button was pressed. Show marks
 * it open, gets a window from IEMainWindow.ShowAnyWindow, sets itself as that window's MDDialog
 * and moves focus to the main window. Each button handler clears IsOpen and completes the Alert's
 * CompletionSource with its Result. Because TrySetResult is used, only the first click decides the
 * outcome.
 */
using System.ComponentModel;
using System.Windows.Controls;

namespace iExplorer.Utilities.Alert
{
    /// <summary>
    /// Custom MessageBox Popup.
    /// </summary>
    public partial class AlertControl : UserControl, INotifyPropertyChanged
    {
        private Alert _alertObj;
        private bool _isOpen;
        private IEMainWindow _parentWindow;

        public Alert AlertObj { get { return _alertObj; } set { if ( Equals( _alertObj, value ) ) return; _alertObj = value; OnPropertyChanged( nameof ( AlertObj ) ); } }
        public bool IsOpen { get { return _isOpen; } set { if ( _isOpen == value ) return; _isOpen = value; OnPropertyChanged( nameof ( IsOpen ) ); } }
        public IEMainWindow ParentWindow { get { return _parentWindow; } set { if ( Equals( _parentWindow, value ) ) return; _parentWindow = value; OnPropertyChanged( nameof ( ParentWindow ) ); } }


        /// <summary>
        /// The Alert reference is what the click handlers complete, so it must be set before any
        /// button is used.
        /// </summary>
        public AlertControl(Alert alertObj)
        {
            InitializeComponent();
            AlertObj = alertObj;
        }

        public void Show()
        {
            IsOpen = true;
            // ParentWindow is replaced on each Show with whatever ShowAnyWindow returns.
            ParentWindow = IEMainWindow.ShowAnyWindow();
            ParentWindow.MDDialog = this;
            MPUtilities.FocusOnMainWindow(null);
        }

        /// <summary>
        /// IsOpen is cleared before the result is published to waiting callers.
        /// </summary>
        private void btnOther_Click( object sender, System.Windows.RoutedEventArgs e )
        {
            IsOpen = false;
            AlertObj.CompletionSource.TrySetResult( Alert.Result.OtherButton );
        }

        private void btnCancel_Click( object sender, System.Windows.RoutedEventArgs e )
        {
            IsOpen = false;
            AlertObj.CompletionSource.TrySetResult(Alert.Result.CancelButton);
        }

        private void btnConfirm_Click( object sender, System.Windows.RoutedEventArgs e )
        {
            IsOpen = false;
            AlertObj.CompletionSource.TrySetResult( Alert.Result.ConfirmButton );
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Takes a local copy of the handler before invoking it, as in Alert.
        /// </summary>
        public virtual void OnPropertyChanged( string propertyName )
        {
            var handler = PropertyChanged;
            if (handler != null)
                handler( this, new PropertyChangedEventArgs( propertyName ) );
        }
    }
}
