/*
 * Holds one dialog's title, text and button settings as change-notifying properties, plus a
 * TaskCompletionSource that resolves to the button that closed it. The constructor and Show both
 * hand creation or display of an AlertControl to Invoker.Start, and the control completes the task
 * when a button is clicked. Callers may ignore the result (static Show), await ResultTask
 * (ShowAsync), or block with GetDialogResult.
 */
using System.ComponentModel;
using System.Threading.Tasks;

namespace iExplorer.Utilities.Alert
{
    /// <summary>
    /// Custom MessageBox control (to replace built-in WPF one).
    /// </summary>
    public class Alert : INotifyPropertyChanged
    {
        /// <summary>
        /// The value ResultTask completes with; each one matches one of the control's three click
        /// handlers.
        /// </summary>
        public enum Result{ConfirmButton, CancelButton, OtherButton}

        private AlertControl _alertCtrl;
        private string _title;
        private string _text;
        private bool _showCancelButton;
        private bool _showOtherButton;
        private string _otherButtonText;

        /// <summary>
        /// Assigned by the constructor's queued work, or by Show if that work has not assigned it
        /// yet.
        /// </summary>
        AlertControl AlertCtrl { get { return _alertCtrl; } set { if ( Equals( _alertCtrl, value ) ) return; _alertCtrl = value; OnPropertyChanged( nameof (AlertCtrl ) ); } }
        /// <summary>
        /// Each string setter compares ordinally and returns early on an equal value, so setting
        /// the same text again raises no PropertyChanged.
        /// </summary>
        public string Title { get { return _title; } set { if ( string.Equals( _title, value, System.StringComparison.Ordinal ) ) return; _title = value; OnPropertyChanged( nameof ( Title ) ); } }
        public string Text { get { return _text; } set { if ( string.Equals( _text, value, System.StringComparison.Ordinal ) ) return; _text = value; OnPropertyChanged( nameof ( Text ) ); } }
        public string ConfirmButtonText { get { return _confirmButtonText; } set { if ( string.Equals( _confirmButtonText, value, System.StringComparison.Ordinal ) ) return; _confirmButtonText = value; OnPropertyChanged( nameof ( ConfirmButtonText ) ); } }
        public string CancelButtonText
        {
            get
            {
                return _cancelButtonText;
            }
            set
            {
                if(  string.Equals( _cancelButtonText, value, System.StringComparison.Ordinal ) ) return;
                _cancelButtonText = value;
                OnPropertyChanged(nameof(CancelButtonText));
            }
        }

        /// <summary>
        /// Both flags start false, the bool default, until a caller sets them.
        /// </summary>
        public bool ShowCancelButton { get { return _showCancelButton; } set { if ( _showCancelButton == value ) return; _showCancelButton = value; OnPropertyChanged( nameof ( ShowCancelButton ) ); } }
        public bool ShowOtherButton { get { return _showOtherButton; } set { if ( _showOtherButton == value ) return; _showOtherButton = value; OnPropertyChanged( nameof ( ShowOtherButton ) ); } }

        public string OtherButtonText { get { return _otherButtonText; } set { if ( string.Equals( _otherButtonText, value, System.StringComparison.Ordinal ) ) return; _otherButtonText = value; OnPropertyChanged( nameof ( OtherButtonText ) ); } }

        /// <summary>
        /// One per Alert and created with it, so an Alert can produce only one result; once set,
        /// later TrySetResult calls are ignored.
        /// </summary>
        public TaskCompletionSource<Result> CompletionSource { get; } = new TaskCompletionSource<Result>();

        /// <summary>
        /// Field initializers run before the constructor body, so these defaults are in place
        /// before any control is created.
        /// </summary>
        private string _confirmButtonText = "OK";

        private string _cancelButtonText = "Cancel";

        public Task<Result> ResultTask { get { return CompletionSource.Task; } }

        /// <summary>
        /// The returned task is discarded, so the caller does not wait for a button.
        /// </summary>
        public static void Show(string title, string text) => ShowAsync(title, text);

        public static Task<Result> ShowAsync( string title, string text )
        {
            // The object initializer sets Title and Text only after the constructor has already
            // queued creation of the control.
            var alert = new Alert() { Title = title, Text = text };
            alert.Show();
            return alert.ResultTask;
        }

        public Alert()
        {
            Invoker.Start(() =>
            {
                AlertCtrl = new AlertControl(this);
            });
        }

        public void Show()
        {
            // The ?? assignment creates the control here only if AlertCtrl is still null.
            Invoker.Start(() =>
            {
                ( AlertCtrl ?? ( AlertCtrl = new AlertControl( this ) ) ).Show();
            });
        }

        public Task<Result> ShowAsync()
        {
            Show();
            return ResultTask;
        }

        public Result GetDialogResult()
        {
            Show();
            var dispatcher = System.Windows.Application.Current?.Dispatcher;
            // On the dispatcher thread, a plain Wait would block the dispatcher that must handle
            // the click completing the task. A nested frame keeps processing messages until the
            // task finishes. Off that thread, or when already completed, it goes straight to Wait.
            if ( dispatcher != null && dispatcher.CheckAccess() && !ResultTask.IsCompleted )
            {
                // On the UI thread, keep processing queued work so the dialog can show and respond.
                var frame = new System.Windows.Threading.DispatcherFrame();
                // Runs on the default scheduler rather than the busy dispatcher; clearing Continue
                // makes PushFrame return.
                ResultTask.ContinueWith( t => frame.Continue = false, TaskScheduler.Default );
                System.Windows.Threading.Dispatcher.PushFrame( frame );
            }
            // After the frame exits the task is complete, so this returns at once.
            ResultTask.Wait();
            return ResultTask.Result;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged( string propertyName )
        {
            // Copying the handler first keeps an unsubscribe between the null check and the call
            // from causing a null invocation.
            var handler = PropertyChanged;
            if (handler != null)
                handler( this, new PropertyChangedEventArgs( propertyName ) );
        }
    }
}
