using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
    internal partial class IEPreferenceDiskMounting : UserControl
    {
        public IEPreferenceDiskMounting()
        {
            InitializeComponent();
            UpdateSourceList();
            // The page stays for the window's life: an item set to auto-mount later is listed too.
            Disk_Mounting.AutoDiskMount.AutoMountItemObjsChanged += (s, e) => Dispatcher.BeginInvoke(new System.Action(UpdateSourceList));
        }

        public void SavePreferences()
        {
            // An indeterminate check box counts as unchecked.
            bool doAutomounting = chbx_autoMount.IsChecked.GetValueOrDefault();
            Properties.Settings.Default.DoAutomounting = doAutomounting;
            // When automounting is off, background running and any-device mounting are forced off
            // whatever the boxes show, and autorun is cleared.
            if (doAutomounting)
            {
                bool allowInBackground = chbx_allowIExplorerInBackground.IsChecked.GetValueOrDefault();
                if (allowInBackground)
                {
                    Properties.Settings.Default.AllowInBackground = true;
                }
                else
                {
                    Properties.Settings.Default.AllowInBackground = false;
                    // Autorun is only cleared here; turning background running on does not enable
                    // it.
                    App.SetAutorun(false);
                }
                Properties.Settings.Default.AutoMountForAnyDevice = chkbx_alwaysAutomout.IsChecked.GetValueOrDefault();
            }
            else
            {
                App.SetAutorun(false);
                Properties.Settings.Default.AutoMountForAnyDevice = false;
                Properties.Settings.Default.AllowInBackground = false;
            }
            // Shutdown mode is updated from the new values before saving, so it follows the
            // current choices even if saving fails.
            App.UpdateShutdownModeFromPrefs();
            Properties.Settings.Default.Save();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Settings are read only at runtime so the designer does not touch stored preferences.
            if (!DesignerProperties.GetIsInDesignMode(this))
            {
                chbx_autoMount.IsChecked = Properties.Settings.Default.DoAutomounting;
                chbx_allowIExplorerInBackground.IsChecked = Properties.Settings.Default.AllowInBackground;
                chkbx_alwaysAutomout.IsChecked = Properties.Settings.Default.AutoMountForAnyDevice;
                UpdateEnabling();
            }
        }

        private void UpdateSourceList()
        {
            // Read from the setting each time (the older list kept the entries it first read, so
            // an item set to auto-mount later was not listed, and a removal wrote the old list back).
            mountDeviceItems.ItemsSource = Disk_Mounting.AutoDiskMount.AutoMountItemObjs;
            // Refresh forces a redraw because a list from AutoMountItemObjs may not raise change
            // notifications.
            mountDeviceItems.Items.Refresh();
        }

        private void chbx_autoMount_Click(object sender, RoutedEventArgs e)
        {
            UpdateEnabling();
            // The settings panel has no Save button: a choice is kept when it is made.
            SavePreferences();
        }

        private void chbx_allowIExplorerInBackground_Click(object sender, RoutedEventArgs e)
        {
            UpdateEnabling();
            SavePreferences();
        }

        private void UpdateEnabling()
        {
            // Only the device list and the background box follow the main box; the any-device box
            // stays enabled either way.
            if (chbx_autoMount.IsChecked.GetValueOrDefault())
            {
                mountDeviceItems.IsEnabled = true;
                chbx_allowIExplorerInBackground.IsEnabled = true;
            }
            else
            {
                mountDeviceItems.IsEnabled = false;
                chbx_allowIExplorerInBackground.IsEnabled = false;
            }
        }

        private void chbx_startIExplorerOnConnection_Checked(object sender, RoutedEventArgs e)
        {
        }

        private void mi_Remove_Click(object sender, RoutedEventArgs e)
        {
            var item = mountDeviceItems.SelectedItem as Disk_Mounting.AutoDiskMount;
            // Nothing happens when no row is selected. The list is reloaded after removal so it
            // shows the stored items.
            if (item != null)
            {
                item.RemoveAutomount();
                UpdateSourceList();
            }
        }
    }
}
