/*
 * Shows four startup and navigation options as check boxes, filled from the application settings
 * and the current autorun state when the control is built. SavePreferences writes them back. The
 * "don't open window" box depends on "run on startup": it is enabled only while that box is
 * checked, and it is cleared when that box is unchecked.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEPreferenceGeneral.xaml
    /// </summary>
    internal partial class IEPreferenceGeneral : UserControl
    {
        /// <summary>
        /// A setting is only ever used to check a box here, so a false setting leaves the box in
        /// its XAML default state.
        /// </summary>
        public IEPreferenceGeneral()
        {
            InitializeComponent();

            // Updates
            if (Properties.Settings.Default.CheckForUpdatesAtStartup)
                chkbx_CheckForUpdates.IsChecked = true;


            // Local drive
            if (Properties.Settings.Default.ShowLocalDriveInNavBar)
                chkbx_DisplayLocalDrive.IsChecked = true;


            // Run On Startup
            if (App.IsAutorunSet())
            {
                // This box reflects the live autorun state from App.IsAutorunSet rather than a
                // stored setting.
                chkbx_RunOnStartup.IsChecked = true;
                chkbx_OnStartDontOpenWindow.IsEnabled = true;
            }
            else
            {
                // Dependent
                chkbx_OnStartDontOpenWindow.IsEnabled = false;
            }

            // The dependent box's checked state loads from settings even when it is disabled, so
            // it can show checked but greyed out.
            if (Properties.Settings.Default.OnLoginStartupDontOpenWindow)
                chkbx_OnStartDontOpenWindow.IsChecked = true;

        }

        /// <summary>
        /// Only changes the controls; nothing is persisted until SavePreferences runs when the settings panel closes.
        /// </summary>
        public void RestoreDefaults()
        {
            chkbx_CheckForUpdates.IsChecked = true;
            chkbx_DisplayLocalDrive.IsChecked = false;
            chkbx_RunOnStartup.IsChecked = false;
            chkbx_OnStartDontOpenWindow.IsChecked = false;
            // Setting IsChecked from code does not raise Click, so the disable that
            // chkbx_RunOnStartup_Click would do has to be repeated here.
            chkbx_OnStartDontOpenWindow.IsEnabled = false;
        }

        public void SavePreferences()
        {
            // Check For Updates
            if (chkbx_CheckForUpdates.IsChecked == true)
                Properties.Settings.Default.CheckForUpdatesAtStartup = true;
            else
                Properties.Settings.Default.CheckForUpdatesAtStartup = false;

            // Local drive
            if (chkbx_DisplayLocalDrive.IsChecked == true)
                Properties.Settings.Default.ShowLocalDriveInNavBar = true;
            else
                Properties.Settings.Default.ShowLocalDriveInNavBar = false;

            // Run On Startup
            if (chkbx_OnStartDontOpenWindow.IsChecked == true)
                Properties.Settings.Default.OnLoginStartupDontOpenWindow = true;
            else
                Properties.Settings.Default.OnLoginStartupDontOpenWindow = false;

            // Autorun goes through App.SetAutorun instead of a setting, and it is applied on every
            // save even if unchanged.
            if (chkbx_RunOnStartup.IsChecked == true)
                App.SetAutorun(true);
            else
                App.SetAutorun(false);

            // A single Save persists all three settings written above together.
            Properties.Settings.Default.Save();
        }

        private void chkbx_RunOnStartup_Click(object sender, RoutedEventArgs e)
        {
            if (chkbx_RunOnStartup.IsChecked == true)
            {
                chkbx_OnStartDontOpenWindow.IsEnabled = true;
            }
            else
            {
                // Clearing before disabling means a disabled box is always saved as false.
                chkbx_OnStartDontOpenWindow.IsChecked = false;
                chkbx_OnStartDontOpenWindow.IsEnabled = false;
            }
        }
    }
}
