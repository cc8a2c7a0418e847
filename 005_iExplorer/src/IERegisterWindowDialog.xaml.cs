/*
 * Backs a WPF registration dialog whose bound properties regroup a typed key into dash-separated
 * blocks of five, track its validation status and run an optional 60-second countdown. Typing goes
 * through TextBox_PreviewKeyDown into RegistrationKeyWODashes, which rebuilds RegistrationKey. Its
 * change handler sets Incomplete or, at 25 characters, Validating, and arms a one-second one-shot
 * timer. That timer calls validateKey on a thread-pool thread, which checks the key locally
 * through RegistrationManager, posts it to the session API and stores it only when the server
 * accepts it. Setters raise PropertyChanged for each dependent computed property, so bindings
 * refresh on their own.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Humanizer;
using iExplorer.Utilities;
using iExplorer.WebApi;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IERegisterWindowDialog.xaml
	/// </summary>
	public partial class IERegisterWindowDialog : UserControl, System.ComponentModel.INotifyPropertyChanged
	{
		/// <summary>
		/// Each access builds a fresh dialog; neither property caches an instance.
		/// </summary>
		public static IERegisterWindowDialog DesignerInstance => new IERegisterWindowDialog();
		public static IERegisterWindowDialog NewInstance => new IERegisterWindowDialog();

		/// <summary>
		/// Ticks once a second while the countdown runs; it is disposed and cleared when the count
		/// reaches zero.
		/// </summary>
		Timer countDownTimer;
		/// <summary>
		/// One-shot timer that delays validateKey by a second after the key reaches 25 characters;
		/// it is replaced on each new full key, so rapid edits restart the delay.
		/// </summary>
		Timer validationTimer;
		
		#region Public View Model Variables

		public enum RegKeyStatus { None, Incomplete, Validating, Invalid, Invalid_iExplorerVersion3, ApiInvalid, Valid }

		// --- Status

		RegKeyStatus _Status = RegKeyStatus.None;
		public RegKeyStatus Status
		{
			get
			{
				return _Status;
			}
			set
			{
				if (_Status != value)
				{
					_Status = value;

					// Computed getters cannot signal their own changes, so each property that
					// reads Status is announced here.
					OnPropertyChanged("StatusIsValid");
					OnPropertyChanged("CloseButtonText");
					OnPropertyChanged("StatusIsInvalid_IExplorerVersion3");
					OnPropertyChanged("StatusIsNone");
					OnPropertyChanged("StatusText");
					OnPropertyChanged("StatusTextColor");
					OnPropertyChanged("Status");
				}
			}
		}

		public bool StatusIsValid => Status == RegKeyStatus.Valid;

		public bool StatusIsInvalid_IExplorerVersion3 => Status == RegKeyStatus.Invalid_iExplorerVersion3;

		public bool StatusIsNone => Status == RegKeyStatus.None;

		public enum CountdownTimerStatus { None, InProgress, Finished }

		// --- CountdownStatus

		CountdownTimerStatus _CountdownStatus = CountdownTimerStatus.None;
		public CountdownTimerStatus CountdownStatus
		{
			get
			{
				return _CountdownStatus;
			}
			set
			{
				if (_CountdownStatus != value)
				{
					_CountdownStatus = value;

					OnPropertyChanged("CountdownInProgress");
					OnPropertyChanged("CloseButtonText");
					OnPropertyChanged("CountdownStatus");
				}
			}
		}

		public bool CountdownInProgress => CountdownStatus == CountdownTimerStatus.InProgress;

		// --- NotificationMessage

		string notificationMessage;
		public string NotificationMessage
		{
			get
			{
				return notificationMessage;
			}
			set
			{
				if (!string.Equals(notificationMessage, value, StringComparison.Ordinal))
				{
					notificationMessage = value;

					OnPropertyChanged("NotificationMessage");
				}
			}
		}

		// --- CountdownTimeRemaining

		int _CountdownTimeRemaining = 60;
		/// <summary>
		/// Decremented by TimerThreadStart; start60SecondCountdown resets it to 60 before each run.
		/// </summary>
		public int CountdownTimeRemaining
		{
			get
			{
				return _CountdownTimeRemaining;
			}
			set
			{
				if (_CountdownTimeRemaining != value)
				{
					_CountdownTimeRemaining = value;

					OnPropertyChanged("CountdownTimeRemaining");
				}
			}
		}

		public string CloseButtonText
		{
			get
			{
				// Valid is checked first, so a successful registration shows Complete even while
				// the countdown is still running.
				if (StatusIsValid) { return "Complete"; }
				if (CountdownInProgress) { return "Wait..."; }
				return "Close";
			}
		}

		// --- IsOpen

		bool isOpen = false;
		public bool IsOpen
		{
			get
			{
				return isOpen;
			}
			set
			{
				if (isOpen != value)
				{
					isOpen = value;
					OnPropertyChanged("IsOpen");
				}
			}
		}

		// --- TitleText

		public string TitleText => $"Register iExplorer {App.Version.Major} and Instantly Unlock {(string.IsNullOrEmpty(FeatureName) ? "All Features" : "'" + FeatureName + "'")}";

		// --- FeatureName

		string featureName;
		public string FeatureName
		{
			get
			{
				return featureName;
			}
			set
			{
				if (!string.Equals(featureName, value, StringComparison.Ordinal))
				{
					featureName = value;
					OnPropertyChanged("TitleText");
					OnPropertyChanged("FeatureName");
				}
			}
		}

		/// <summary>
		/// Static so it outlives a single dialog instance; the buy button falls back to it when
		/// this dialog was opened without a feature name.
		/// </summary>
		public static string LastFeatureName { get; set; } = null;

		// --- RegistrationKey

		string _RegistrationKey = "";
		public string RegistrationKey
		{
			get
			{
				return _RegistrationKey;
			}
			set
			{
				if (!string.Equals(_RegistrationKey, value, StringComparison.Ordinal))
				{
					_RegistrationKey = value;
					
					// OnRegistrationKeyChanged assigns the normalized key back to this property
					// and re-enters the setter once; the nested call normalizes an already
					// normalized value to the same string, so its own assignment stops at the
					// equality check.
					OnPropertyChanged("RegistrationKeyWODashes");
					OnPropertyChanged("StatusText");
					this.OnRegistrationKeyChanged();
					OnPropertyChanged("RegistrationKey");
				}
			}
		}

		public string RegistrationKeyWODashes
		{
			get
			{
				return RegistrationKey.Replace("-", "");
			}
			set
			{
				if (!string.Equals(RegistrationKeyWODashes, value, StringComparison.Ordinal))
				{
					// Keeps letters and digits only, uppercases them, keeps the first 25, regroups
					// them in fives and lowercases every I, e.g. "abcdefgh" becomes "ABCDE-FGH".
					var newValue = value.RemoveNonAlphaNumericChars().ToUpper().Truncate(25, "", TruncateFrom.Right).Chunk(5).Join("-").Replace("I", "i");

					// Lengths 5, 11, 17 and 23 end a complete group, so a trailing dash is added,
					// e.g. "ABCDE" becomes "ABCDE-"; length 29, the full key, gets none.
					if (newValue.Length.IsBetween(1, 28) && ((newValue.Length + 1) % 6 == 0)) { newValue += "-"; }

					RegistrationKey = newValue;
					OnPropertyChanged("StatusText");
					OnPropertyChanged("RegistrationKeyWODashes");
				}
			}
		}

		public string StatusText
		{
			get
			{
				switch (Status)
				{
					// Counts key characters only, not dashes: with 7 entered this gives "18
					// characters remaining.".
					case RegKeyStatus.Incomplete: return "{0} characters remaining.".FormatWith(25 - RegistrationKeyWODashes.Length);
					case RegKeyStatus.Valid: return "Thank you for registering iExplorer!";
					case RegKeyStatus.Invalid: return "Invalid Key";
					case RegKeyStatus.Invalid_iExplorerVersion3: return "iExplorer Version 3 key is not valid with iExplorer 4";
					// Shows the server-side activation status that validateKey sets.
					case RegKeyStatus.ApiInvalid: return ApiActivationStatusMessage;
					case RegKeyStatus.Validating: return "Validating...";
					default: return "";
				}
			}
		}

		string _ApiActivationStatusMessage = null;
		public string ApiActivationStatusMessage
		{
			get
			{
				return _ApiActivationStatusMessage;
			}
			set
			{
				if (!string.Equals(_ApiActivationStatusMessage, value, StringComparison.Ordinal))
				{
					_ApiActivationStatusMessage = value;

					OnPropertyChanged("StatusText");
					OnPropertyChanged("ApiActivationStatusMessage");
				}
			}
		}

		/// <summary>
		/// Only Invalid is shown in red; the version-3, API and incomplete states stay gray.
		/// </summary>
		public Brush StatusTextColor => Status == RegKeyStatus.Invalid ? Brushes.DarkRed : Brushes.Gray;

		#endregion

		public IERegisterWindowDialog()
		{
			InitializeComponent();
		}

		#region Methods and Countdown Threading

		/// <summary>
		/// Resets the count before marking the countdown running, so the first shown value is 60;
		/// the first tick comes one second later.
		/// </summary>
		void start60SecondCountdown()
		{
			CountdownTimeRemaining = 60;
			CountdownStatus = CountdownTimerStatus.InProgress;
			countDownTimer = new Timer(TimerThreadStart, new AutoResetEvent(false), 1000, 1000);
		}

		internal void ShowModal(string featureName = null, bool countdown = false) {

			// If the active window already shows an open registration dialog, that instance is
			// reused and only its countdown is restarted, instead of being replaced by this new
			// one.
			if (IEMainWindow.ActiveWindow?.MDDialog?.GetType() == typeof(IERegisterWindowDialog)) {
				if ((IEMainWindow.ActiveWindow?.MDDialog as IERegisterWindowDialog)?.IsOpen == true) {
                    var openDialog = IEMainWindow.ActiveWindow.MDDialog as IERegisterWindowDialog;
                    if(openDialog != null) {
                        openDialog.IsOpen = true;
                        if (countdown) {
                            openDialog.start60SecondCountdown();
                        }
                    }

					return;
                }
            }
            
			// In silent mode nothing new is shown, but the branch above still lets an open dialog
			// restart its countdown.
			if (App.IsSilentMode) { return; }

			if (countdown) { start60SecondCountdown(); }
			IsOpen = true;
			FeatureName = featureName;
			// Hands this control to the active main window as its current dialog, after IsOpen and
			// FeatureName are set.
			IEMainWindow.ActiveWindow.MDDialog = this;
		}

		public static void Show(bool countDown = false, string featureName = null, string notificationMessage = null)
		{
			try
			{
                // The dialog is built on the dispatcher thread of the window that ShowAnyWindow
                // returns, so callers may use this from any thread; if that returns null, nothing
                // is shown. Only exceptions raised while queuing the work are caught and sent to
                // BugTracker.
                IEMainWindow.ShowAnyWindow()?.Dispatcher.BeginInvoke(new System.Action(() => {
                    // Stored only when given, so a later call without a feature keeps the earlier
                    // name for the buy button.
                    if (featureName != null) {  LastFeatureName = featureName; }
                    new IERegisterWindowDialog { NotificationMessage = notificationMessage }.ShowModal(featureName, countDown);
                    MPUtilities.FocusOnMainWindow();
                }));
            }
			catch (Exception ex) { BugTracker.CaptureException(ex); }
		}

		/// <summary>
		/// Runs on a thread-pool thread once per second. After 60 ticks the status becomes
		/// Finished, which switches CloseButtonText back from Wait..., and the timer is disposed.
		/// </summary>
		void TimerThreadStart(object state)
		{
			CountdownTimeRemaining--;
			if (CountdownTimeRemaining <= 0) { 
				CountdownStatus = CountdownTimerStatus.Finished;
				countDownTimer?.Dispose();
				countDownTimer = null;
			}
		}
		
		#endregion Methods and Countdown Threading
		
		#region Events

		private void btn_BuyCode_Click(object sender, RoutedEventArgs e)
		{
			// Uses the last feature name passed to Show when this instance has none.
			MPUtilities.OpenPurchasePageURLInBrowser(FeatureName ?? LastFeatureName);
		}

		/// <summary>
		/// Called once by validationTimer. Order matters: a key that passes the version-3 check is
		/// reported as such before the current check could just call it Invalid. Only keys that
		/// pass both local checks are sent to the server.
		/// </summary>
		public void validateKey(object state) {
			// The field is cleared so that OnRegistrationKeyChanged finds no pending timer to
			// dispose.
			validationTimer.Dispose();
			validationTimer = null;

			//if someone saved the key to the old version of iExplorer (version 3), it is
			//not yet valid for iExplorer VERSION 4.
			//The following if statement catches iExplorer version 3 keys and informs the user.
			if (RegistrationManager.CheckRegKeyOf25Chars(this.RegistrationKey, RegistrationManager.SALT_FOR_IEXLPORER_3)) {
				Status = RegKeyStatus.Invalid_iExplorerVersion3;
				return;
			}

			if (RegistrationManager.RegistrationKeyIsValid(this.RegistrationKey) == false) {
				Status = RegKeyStatus.Invalid;
				return;
			}

			try
			{
				// Blocks this timer thread until the session request completes; Sessions then
				// holds the validation result and activation status read below.
				Sessions.PostSession(RegistrationKey).Wait();

				Status = Sessions.RegistrationKeyValidated ? RegKeyStatus.Valid : RegKeyStatus.ApiInvalid;
				// Title-cased and shown through StatusText when Status is ApiInvalid.
				ApiActivationStatusMessage = Sessions.SessionData.activation_status.Humanize(LetterCasing.Title);
			}
			catch (Exception ex)
			{
				Status = RegKeyStatus.ApiInvalid;
				ApiActivationStatusMessage = "Request rejected by server";
				
				// Also queues the first exception message as a snackbar notice, with a fixed
				// fallback text.
				Snack.QueueMessage(ex.Messages().FirstOrDefault() ?? "Request rejected by server", false);
			}

			// Only a server-confirmed key is persisted; SetRegistryRegKey also refreshes the
			// shared IsRegistered state.
			if (Status == RegKeyStatus.Valid) {
				RegistrationManager.SetRegistryRegKey(this.RegistrationKey);
			}
		}

		void btn_Close_Click(object sender, RoutedEventArgs e)
		{
			IsOpen = false;
		}

		void OnRegistrationKeyChanged()
		{
			// Same normalization as RegistrationKeyWODashes, so a key pasted or bound directly
			// into RegistrationKey also ends up in the grouped form.
			var newValue = RegistrationKey.
				RemoveNonAlphaNumericChars().
				ToUpper().
				Truncate(25, "", TruncateFrom.Right).
				Chunk(5).
				Join("-").
				Replace("I", "i");

			if (newValue.Length.IsBetween(1, 28) && ((newValue.Length + 1) % 6 == 0)) { newValue += "-"; }

			RegistrationKey = newValue;

			//start a 1second TimerThread to determine validity

			if(RegistrationKeyWODashes.Length == 25) {
				Status = RegKeyStatus.Validating;
				// Disposing a pending timer debounces validation, so only the latest full key is
				// checked.
				if(validationTimer != null) {
					validationTimer.Dispose();
				}		
				// Due in 1000 ms with an infinite period, so it fires once.
				validationTimer = new Timer(validateKey, new AutoResetEvent(false), 1000, Timeout.Infinite);
			}
			else {
				Status = RegKeyStatus.Incomplete;
			}
		}
		
		/// <summary>
		/// Handles editing keys itself so the caret steps over the auto-inserted dashes; with a
		/// selection active, the key is left to the TextBox.
		/// </summary>
		private void TextBox_PreviewKeyDown(object sender, KeyEventArgs e)
		{
			TextBox tb = sender as TextBox;
			if(tb.SelectionLength > 0) { return; }
			int cursorIndex = tb.CaretIndex;
			// Maps the caret in the dashed text to an index in the dash-free key, since each six
			// shown characters hold one dash: caret 7 in "ABCDE-FG" gives 7 - 1 = 6.
			int normCursorIndex = tb.CaretIndex - tb.CaretIndex / 6;

			if (e.Key == Key.Back && normCursorIndex > 0) {
				RegistrationKeyWODashes = RegistrationKeyWODashes.Remove(normCursorIndex - 1, 1);
				e.Handled = true;
				// Maps back to the dashed text by adding one dash per five characters: backspace
				// at caret 7 above removes F and puts the caret at 5 + 5/5 = 6, right after the
				// dash.
				tb.CaretIndex = normCursorIndex - 1 + (normCursorIndex - 1) / 5;

            }

            if (e.Key == Key.Delete && normCursorIndex < RegistrationKeyWODashes.Length) {
                RegistrationKeyWODashes = RegistrationKeyWODashes.Remove(normCursorIndex, 1);
                // Delete removes the character after the caret, so the caret stays where it was.
                tb.CaretIndex = cursorIndex;
                e.Handled = true;
            }


            // Shifted digit keys are excluded. The last character of the key name is the typed
            // character: A for Key.A, 5 for Key.D5 or Key.NumPad5.
            if (IsKeyAChar(e.Key) || (IsKeyADigit(e.Key) && !MPUtilities.ShiftPressed)) {
                if (!MPUtilities.CtrlPressed && !MPUtilities.AltPressed && RegistrationKeyWODashes.Length < 25) {
                    RegistrationKeyWODashes = RegistrationKeyWODashes.Insert(normCursorIndex, e.Key.ToString().Last().ToString());
                    // Moves the caret past the new character and any dash the regrouping added:
                    // inserting X at index 4 of "ABCD" gives "ABCDX-" and caret 5 + 5/5 = 6.
                    tb.CaretIndex = normCursorIndex + 1 + (normCursorIndex + 1) / 5;
                    e.Handled = true;
                }
            }
        }

        public static bool IsKeyAChar(Key key) => iExplorer.Utilities.MPUtilities.IsKeyAChar(key);
        public static bool IsKeyADigit(Key key) => iExplorer.Utilities.MPUtilities.IsKeyADigit(key);
		private void btn_getUpgradeDiscountClick(object sender, RoutedEventArgs e) {
			// Passes FeatureName with the upgrade page, without the LastFeatureName fallback the
			// buy button uses.
			MPUtilities.OpenWebpageURL("https://www.vendor.example/iexplorer/upgrade", true, FeatureName);
		}
		#endregion Events

        #region INotifyPropertyChanged Members

        [field:NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName) {
            if (PropertyChanged != null) {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion
	}
}
