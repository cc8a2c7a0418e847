/*
 * Hosts the main window. It registers keyboard shortcuts for preferences and history navigation,
 * and hooks the Win32 message loop so that drive arrival and removal reach the device manager. It
 * also shows or hides the connect-device screen each time the root item raises PropertyChanged.
 * The static ActiveWindow points at the current window: ShowAnyWindow creates one when it is null,
 * and InvokeOnActiveOrNow and ShowCustomModal route their work through it. Closing clears it, so
 * these calls then fall back to the application dispatcher or return false. SettingsIsOpen drives
 * the settings flyout and saves preferences when it closes.
 */
using iExplorer.About;
using iExplorer.Device_Manager;
using iExplorer.File_System_Item;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Main_Window;
using iExplorer.Tasks;
using iExplorer.Utilities;
using MahApps.Metro.Controls;
using MahApps.Metro.Controls.Dialogs;
using PhoneNumbers;
using SharpRaven.Data;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Deployment.Application;
using System.Linq;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEMainWindow.xaml
    /// </summary>
    public partial class IEMainWindow : INotifyPropertyChanged
    {
        private const int WM_DEVICECHANGE = 0x0219;			// system detected a hardware change
        private const int DBT_DEVICEARRIVAL = 0x8000;		// a device has been added to the system
        private const int DBT_DEVICEREMOVECOMPLETE = 0x8004; // a device has been removed from the system

        private const double MinWindowHeight = 710;
        internal readonly IEConnectDeviceScreen iEConnectDevice;

        private UserControl mdDialog;
        private bool settingsIsOpen = false;

        private static RoutedUICommand _newWindowCommand;
        private static RoutedUICommand _openPreferencesCommand;

        public IEModalDialog _ieModalDialog1;
        public ModalDialog _modalDialog1;

        /// <summary>
        /// The HwndSource for this window only exists once the source is initialized, so the
        /// message hook is attached here after the base call rather than in the constructor.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            ((System.Windows.Interop.HwndSource)PresentationSource.FromVisual(this)).AddHook(WndProc);
        }


        /// <summary>
        /// Only WM_DEVICECHANGE with an arrival or remove-complete code is forwarded to the device
        /// manager. It returns IntPtr.Zero and never sets handled, so every message, including
        /// these, still gets default processing.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam,
        IntPtr lParam, ref bool handled)
        {
            if (msg == WM_DEVICECHANGE)
            {
                // For WM_DEVICECHANGE the event type arrives in wParam; any other value, such as a
                // query-remove, matches neither branch and is ignored.
                uint evt = (uint)wParam;
                if (evt == DBT_DEVICEARRIVAL)
                { // a device has been added to the system
                    IEClassicDeviceManager.SharedInstance().HandleDriveConnected();
                }
                else if (evt == DBT_DEVICEREMOVECOMPLETE)
                { // a device has been removed from the system
                    IEClassicDeviceManager.SharedInstance().HandleDriveDisconnected();
                }
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// Set by the constructor and cleared in _this_Closing; the static helpers below act on
        /// whatever window this holds at call time.
        /// </summary>
        public static IEMainWindow ActiveWindow { get; set; } = null;

        public bool ShowsDebugMenu
        {
            get
            {
                // The debug menu appears only in debug builds that were not installed through
                // ClickOnce network deployment.
                return App.IsDebugBuild && !ApplicationDeployment.IsNetworkDeployed;
            }
        }

        public UserControl MDDialog
        {
            get
            {
                return this.mdDialog;
            }

            set
            {
                // Equals on the old and new control skips the notification when the same dialog is
                // assigned again.
                if (Equals(this.mdDialog, value))
                    return;
                var before = this.MDDialog;
                this.mdDialog = value;
                var after = this.MDDialog;
                OnPropertyChanged("MDDialog", before, after);
            }
        }

        public bool SettingsIsOpen
        {
            get
            {
                return this.settingsIsOpen;
            }

            set
            {
                if (this.settingsIsOpen == value)
                    return;
                var before = this.SettingsIsOpen;
                this.settingsIsOpen = value;
                // Preferences are saved on every transition to closed, including the forced close
                // in _this_Closing; if the preferences instance is null the save is skipped.
                if (!value) IEPreferences.SharedInstance?.SavePreferences();
                OnSettingsIsOpenChanged();

                var after = this.SettingsIsOpen;
                OnPropertyChanged("SettingsIsOpen", before, after);
            }
        }

        private void OnSettingsIsOpenChanged()
        {
            // BeginInvoke lets the setter run from any thread. The queued action reads
            // SettingsIsOpen when it runs, so after rapid toggles the flyout ends on the latest
            // value.
            this.Dispatcher.BeginInvoke((Action)(() =>
            {
                this.SettingsFlyout.IsOpen = this.SettingsIsOpen;
            }));
        }

        private string settingsHeaderString = "Settings";



        #region Setup


        /// <summary>
        /// Shortcut bindings are added before InitializeComponent. The shared drop watcher and
        /// device manager are created next, then the connect screen is built and shown or hidden
        /// once for the starting state.
        /// </summary>
        public IEMainWindow()
        {
            ActiveWindow = this;
            
            CommandBindings.Add(new CommandBinding(
                new RoutedUICommand("Ctrl+,", "IEOpenPreferencesCommand", typeof(IEMainWindow), new InputGestureCollection(new List<InputGesture>() {
                    new KeyGesture(Key.OemComma, ModifierKeys.Control)
                }))
                , ExecutedOpenPreferencesCommand, CanExecuteOpenPreferencesCommand));
            CommandBindings.Add(new CommandBinding(
                new RoutedUICommand("Alt+Left", "IEBackInHistroyCommand", typeof(IEMainWindow), new InputGestureCollection(new List<InputGesture>() {
                    new KeyGesture(Key.Left, ModifierKeys.Alt)
                }))
                , ExecutedBackCommand, CanExecuteBackCommand));
            CommandBindings.Add(new CommandBinding(
                new RoutedUICommand("Alt+Right", "IEForwardInHistroyCommand", typeof(IEMainWindow), new InputGestureCollection(new List<InputGesture>() {
                    new KeyGesture(Key.Right, ModifierKeys.Alt)
                })),
                ExecutedForwardCommand, CanExecuteForwardCommand));


            InitializeComponent();
            // Reading the shared instances forces their creation now; the discards throw the
            // values away.
            _ = IEFileSystemDropWatcher.SharedInstance;
            _ = IEClassicDeviceManager.SharedInstance();
            iEConnectDevice = new IEConnectDeviceScreen { _mainWindow = this };
            // BeginInvoke marshals the refresh to this window's thread, so the root item may raise
            // PropertyChanged from any thread.
            IERootFSI.SharedInstance.PropertyChanged += (s, e) => Dispatcher.BeginInvoke(new Action(DisplayOrHideConnectDeviceScreen));
            DisplayOrHideConnectDeviceScreen();

            System.Windows.Application.Current.Exit += Current_Exit;

            var screen = System.Windows.Forms.Screen.FromHandle(new System.Windows.Interop.WindowInteropHelper(this).Handle);
            double dpiScale;
            using (var g = System.Drawing.Graphics.FromHwnd(IntPtr.Zero))
            {
                // The desktop DPI divided by 96 gives the scale factor; at 144 DPI it is 1.5.
                dpiScale = g.DpiY / 96.0;
            }
            // WorkingArea is in physical pixels, and dividing by the scale gives
            // device-independent units. For example, 1040 pixels at scale 1.5 gives about 693,
            // which is below 710, so the window height is cut to 693.
            var workingHeight = screen.WorkingArea.Height / dpiScale;
            if (workingHeight < MinWindowHeight)
            {
                this.Height = workingHeight;
            }
        }

        /// <summary>
        /// At application exit this stops the thumbnail cache's work flag and clears the temporary
        /// directory.
        /// </summary>
        private void Current_Exit(object sender, ExitEventArgs e)
        {
            IEThumbnailCacheManager.SharedInstance.AppIsRunning = false;
            MPUtilities.CleanTempDir();
        }

        public void SelectBackupBrowserFromConnectDevice()
        {
            // The flag stops the connect-device screen from reappearing. The backup browser is
            // then activated and the screen's visibility is evaluated again.
            IERootFSI.SharedInstance.doNotReshowConnectDeviceScreen = true;
            IEBackupAccessFSI.SharedInstance.ActivateDirectory(false);
            DisplayOrHideConnectDeviceScreen();
        }

        /// <summary>
        ///     Get the app's active window.
        ///     If one doesn't exist, create one and return it.
        /// </summary>
        /// <returns>
        ///     The app's main window.
        /// </returns>
        public static IEMainWindow ShowAnyWindow()
        {
            if (ActiveWindow == null)
            {
                ActiveWindow = new IEMainWindow();
            }
            // Show is queued rather than run, so the method returns before the window is visible;
            // callers can still set properties on the returned window immediately.
            ActiveWindow.Dispatcher.BeginInvoke((Action)(() =>
            {
                ActiveWindow.Show();
            }));

            return ActiveWindow;
        }

        /// <summary>
        /// Stops preview playback and clears the command bindings so the shortcuts no longer fire
        /// on the closing window.
        /// </summary>
        private void CloseWindowAndExitAppIfNoDisksAreMounted()
        {
            tabItemControl.PreviewControl.StopPreviewPlayback();

            CommandBindings.Clear();

            //If not running in silent mode close the app
            if (!Properties.Settings.Default.AllowInBackground && !App.IsSilentMode)
            {
                System.Windows.Application.Current.Shutdown();
            }
        }

        /// <summary>
        /// Shortcut keys
        /// </summary>
        public static RoutedUICommand NewWindowCommand
        {
            get
            {
                return _newWindowCommand;
            }
        }
        public static RoutedUICommand OpenPreferencesCommand
        {
            get
            {
                return _openPreferencesCommand;
            }
        }

        private void ExecutedNewWindowCommand(object sender, ExecutedRoutedEventArgs e)
        {
            ShowAnyWindow();
        }

        private void CanExecuteNewWindowCommand(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        private void ExecutedOpenPreferencesCommand(object sender, ExecutedRoutedEventArgs e)
        {
            // The preferences shortcut toggles the flyout, so pressing it twice opens and then
            // closes it, which saves preferences.
            SettingsIsOpen = !SettingsIsOpen;
        }

        private void CanExecuteOpenPreferencesCommand(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        private void ExecutedBackCommand(object sender, ExecutedRoutedEventArgs e)
        {
            // History is tracked statically on FileSystemItem, not per window.
            FileSystemItem.MoveBackInHistory();
        }

        private void CanExecuteBackCommand(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        private void ExecutedForwardCommand(object sender, ExecutedRoutedEventArgs e)
        {
            FileSystemItem.MoveForwardInHistory();
        }

        private void CanExecuteForwardCommand(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        private void mi_Quit_Click(object sender, EventArgs e)
        {
            System.Windows.Application.Current.Shutdown();
        }

        /// <summary>
        /// With no active window, the action runs inline when there is no application or
        /// dispatcher, or when the caller is already on the dispatcher thread, even if performNow
        /// is false. Otherwise it uses Invoke when performNow is true and BeginInvoke when it is
        /// false. With a window, performNow runs the action inline on the window thread or waits on
        /// Invoke from elsewhere. Without performNow the action is always queued, even from the
        /// window thread.
        /// </summary>
        public static void InvokeOnActiveOrNow(bool performNow, Action anAction)
        {
            var window = IEMainWindow.ActiveWindow;
            if (window == null)
            {
                if (Application.Current == null || Application.Current.Dispatcher == null || Application.Current.Dispatcher.Thread == Thread.CurrentThread)
                {
                    anAction();

                }
                else if (performNow)
                {
                    Application.Current.Dispatcher.Invoke(anAction);
                }
                else
                {
                    Application.Current.Dispatcher.BeginInvoke(anAction);
                }
                return;
            }

            if (performNow)
            {
                if (window.Dispatcher.Thread == Thread.CurrentThread)
                {
                    anAction();
                }
                else
                {
                    window.Dispatcher.Invoke(anAction);

                }
            }
            else
            {
                window.Dispatcher.BeginInvoke(anAction);

            }
        }


        private void Preferences_Click(object sender, RoutedEventArgs e)
        {
            SettingsIsOpen = !SettingsIsOpen;
        }

        /// <summary>
        /// Used from the app menu.
        /// </summary>
        private void btn_RegisterIExplorer_Click(object sender, RoutedEventArgs e)
        {
            IERegisterWindowDialog.Show(false, null, null);
        }

        #endregion


        private void mi_debugInstantRegister_Click(object sender, RoutedEventArgs e)
        {
        }

        private void mi_checkForUpdates_Click(object sender, RoutedEventArgs e)
        {
            AppUpdater.InstallUpdateSyncWithInfo();
        }

        private void mi_about_Click(object sender, RoutedEventArgs e)
        {
            var window = new IEAbout();
            window.ShowDialog();
        }

        private void mi_GoToDeviceOverview_Click(object sender, RoutedEventArgs e)
        {
            var fsiDeviceOverview = IERootFSI.SharedInstance.Children.FirstOrDefault(x => x.FSIType == FSItemType.Device);
            fsiDeviceOverview?.ActivateDirectory(false);
        }

        private void mi_bookmarkCurrentFSI_Click(object sender, RoutedEventArgs e)
        {
            FileSystemItem.ActiveFSI?.Action_ToggleBookmark();
        }

        private void mi_restoreBookmarksToDefault_Click(object sender, RoutedEventArgs e)
        {
            IEFSIBookmarksRoot.mi_RestoreDefaultBookmarks_Click(sender, e);
        }

        private void mi_BuyRegistrationCodeInBrowser_Click(object sender, RoutedEventArgs e)
        {
            MPUtilities.OpenPurchasePageURLInBrowser("Main Window - Buy Registration");
            IERegisterWindowDialog.Show(false, null, null);
        }

        private void mi_EnterRegistrationCode_Click(object sender, RoutedEventArgs e)
        {
            IERegisterWindowDialog.Show(false, null, null);
        }

        private void mi_visitIExplorerHomePage_Click(object sender, RoutedEventArgs e)
        {
            MPUtilities.OpenWebpageURL("https://vendor.example/iexplorer/", true, "Main Window");
        }

        private void mi_visitIExplorerFAQPage_Click(object sender, RoutedEventArgs e)
        {
            MPUtilities.OpenWebpageURL("http://iexplorer-support.vendor.example/", true, "Main Window");
        }

        private void mi_visitSelmelinSupport_Click(object sender, RoutedEventArgs e)
        {
            MPUtilities.OpenWebpageURL("http://iexplorer-support.vendor.example/", true, "Main Window");
        }

        private void mi_visitSelmelinCom_Click(object sender, RoutedEventArgs e)
        {
            MPUtilities.OpenWebpageURL("https://vendor.example", true, "Main Window");
        }

        private void mi_Tutorials_Click(object sender, RoutedEventArgs e)
        {
            MPUtilities.OpenWebpageURL("https://vendor.example/iexplorer/tutorials/", true, "Main Window");
        }



        private void btnUpdate_Click(object sender, RoutedEventArgs e)
        {
            // Restart launches a new instance of the process, then Shutdown ends this one.
            System.Windows.Forms.Application.Restart();
            System.Windows.Application.Current.Shutdown();
        }


        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Returns false without showing anything when no window is active. Each call builds a new
        /// dialog over Grid1 and replaces the stored reference. Show blocks while pumping the
        /// dispatcher, and the result is true when OK or the done button dismissed the dialog.
        /// </summary>
        public static bool ShowCustomModal(UIElement uiel, Button btnDone, bool includeBackground)
        {
            if (ActiveWindow == null)
                return false;

            ActiveWindow._ieModalDialog1 = new IEModalDialog(ActiveWindow.Grid1);
            var result = ActiveWindow._ieModalDialog1.Show(uiel, btnDone, includeBackground);
            return result;
        }

        public static void HideCustomModal()
        {
            // Only the most recently created dialog can be hidden this way; either reference may
            // be null, and then nothing happens.
            ActiveWindow?._ieModalDialog1?.HideHandlerDialog();
        }

        /// <summary>
        /// Only the property name is raised; the before and after values are not passed on.
        /// </summary>
        public void OnPropertyChanged(string propertyName, object before, object after)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }


        private void SnackbarMessage_ActionClick(object sender, RoutedEventArgs e)
        {
            // The snackbar action cancels the current user task, if there is one.
            IETaskStack.SharedInstance.ActiveUserAction?.Cancel();
        }

        public string SettingsHeaderString
        {
            get
            {
                return this.settingsHeaderString;
            }

            set
            {
                // Ordinal comparison means a change in letter case alone still counts as a change.
                if (string.Equals(this.settingsHeaderString, value, StringComparison.Ordinal))
                    return;
                var before = this.SettingsHeaderString;
                this.settingsHeaderString = value;
                var after = this.SettingsHeaderString;
                OnPropertyChanged("SettingsHeaderString", before, after);
            }
        }

        public void ActivateThreadSafe()
        {
            this.Dispatcher.BeginInvoke((Action)(() =>
            {
                this.Activate();
            }));
        }

        private void _this_Closing(object sender, CancelEventArgs e)
        {
            // Clearing ActiveWindow first makes ShowAnyWindow build a fresh window afterwards.
            // Setting SettingsIsOpen to false saves preferences if the flyout was open. The
            // shutdown check then runs.
            ActiveWindow = null;
            SettingsIsOpen = false;
            CloseWindowAndExitAppIfNoDisksAreMounted();

        }

        private void SnackbarDragDropCancel_Click(object sender, RoutedEventArgs e)
        {
            // Cancelling from the drag-drop snackbar is passed on to the shared drag-drop status.
            DragDropStatus.OnCanceled(sender, e);
        }



    }

}
