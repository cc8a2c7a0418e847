/*
 * Modal preferences window that hosts the tab controls. OK saves every tab and closes, Cancel
 * closes without saving, and Restore Defaults resets tab controls in place. A static property
 * caches the DoNotRecopyDuplicates setting.
 */
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEPreferences.xaml
    /// </summary>
    internal partial class IEPreferences : Window
    {
        /// <summary>
        /// Null means the setting has not been read yet.
        /// </summary>
        private static bool? b_doNotRecopyDupes = null;


        public static bool DoNotReCopyDuplicates
        {
            get 
            {
                // The setting is read only on first access; later reads return the cached field.
                if (!b_doNotRecopyDupes.HasValue)
                    b_doNotRecopyDupes = Properties.Settings.Default.DoNotRecopyDuplicates;

                return b_doNotRecopyDupes.Value;
            }
            set
            {
                b_doNotRecopyDupes = value;
                // The setter updates the cache and persists the value immediately.
                Properties.Settings.Default.DoNotRecopyDuplicates = b_doNotRecopyDupes.Value;
                Properties.Settings.Default.Save();
            }
        }

        //
        // Constructor
        //
        public IEPreferences()
        {
            InitializeComponent();

            // WPF does not allow a window to own itself, so the owner is set only when this window
            // is not the main window.
            if (Application.Current.MainWindow != this)
                this.Owner = Application.Current.MainWindow;
        }

        public static void ShowPreferences()
        {
            IEPreferences prefs = new IEPreferences();
            // ShowDialog blocks until the window closes.
            prefs.ShowDialog();
        }

        public static void ShowDiskMountPreferences()
        {
            IEPreferences.ShowPreferences();
        }

        private void btn_OK_Click(object sender, RoutedEventArgs e)
        {
            // The tabs' RestoreDefaults only change controls, so these saves are what persist
            // anything.
            generalTab.SavePreferences();
            transferTab.SavePreferences();
            iTunesTab.SavePreferences();
            metadataTab.SavePreferences();
            diskMountingTab.SavePreferences();
            dataExportingTab.SavePreferences();

            this.Close();
        }
        private void btn_Cancel_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void btn_RestoreDefaults_Click(object sender, RoutedEventArgs e)
        {
            generalTab.RestoreDefaults();
            transferTab.RestoreDefaults();
            iTunesTab.RestoreDefaults();
            metadataTab.RestoreDefaults();
            dataExportingTab.RestoreDefaults();
        }
    }
}
