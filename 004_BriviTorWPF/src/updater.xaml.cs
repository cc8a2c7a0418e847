/*
 * Shows a window offering a newer version of the program, read from a text source. The first line
 * of that source is the version number, the second the download URL, and the rest the release
 * notes. checkUrlForUpdate compares that version with Application.ProductVersion through
 * CompareVersionStrings; when the remote one is newer, it fills in the window and shows it. The
 * user then closes the window, starts a Downloader, or records the version as skipped in the saved
 * settings, which also hold the check-on-start flag. checkUrlForUpdateWithCallbackDelegate runs
 * the check on a new thread and hands shouldCloseProgram to the callback, after the window closes
 * if one was shown.
 */
using System; 
using System.IO; 
using System.Net; 
using System.Reflection; 

using System.Windows; 
using System.Windows.Controls; 
using System.Windows.Media.Imaging; 
using System.Windows.Threading; 

namespace BriviTor_WPF
{
    /// <summary>
    /// Interaction logic for updater.xaml
    /// </summary>
    public partial class Updater : Window
    {
        public Updater(BitmapImage icon)
        {
            InitializeComponent();
            // The box shows the remembered choice; it starts unchecked in the XAML.
            cb_CheckForUpdates.IsChecked = BriviTor_WPF.Properties.Settings.Default.checkForUpdatesOnStart;

            // Kept so the Downloader window can reuse the same icon.
            programIcon = icon;
            Icon = programIcon;
        }

        public enum UpdateCheckResult { CheckFailed, NoUpdateAvailable, UpdateIsAvailable };
        /// <summary>
        /// Set by the download button from Downloader's result and passed on to the callback once
        /// the window closes.
        /// </summary>
        public bool shouldCloseProgram = false;
        /// <summary>
        /// Written by each checkUrlForUpdate that gets past the skip test; manualUpdateCheck
        /// returns it.
        /// </summary>
        public bool b_updateAvailable = false;

        private String downloadURL;
        private String newVersionNumStr;
        private BitmapImage programIcon;

        private void cb_CheckForUpdates_Checked(object sender, RoutedEventArgs e)
        {
            CheckForUpdates_CheckChange();
        }

        private void cb_CheckForUpdates_Unchecked(object sender, RoutedEventArgs e)
        {
            CheckForUpdates_CheckChange();
        }

        /// <summary>
        /// Both the Checked and Unchecked handlers land here, and each change is saved right away.
        /// </summary>
        private void CheckForUpdates_CheckChange()
        {
            BriviTor_WPF.Properties.Settings.Default.checkForUpdatesOnStart = cb_CheckForUpdates.IsChecked.Value;
            BriviTor_WPF.Properties.Settings.Default.Save();
        }

        public bool shouldCheckForUpdatesOnStart()
        {
            return BriviTor_WPF.Properties.Settings.Default.checkForUpdatesOnStart;
        }

        /// <summary>
        /// Returns true when the window was shown with an update; the other outcomes get a message
        /// box here instead.
        /// </summary>
        public bool manualUpdateCheck(String upgradeURL)
        {
            // Copies the WinForms culture to this thread so the localized strings below resolve in
            // that language.
            System.Threading.Thread.CurrentThread.CurrentCulture = System.Windows.Forms.Application.CurrentCulture;    
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Windows.Forms.Application.CurrentCulture;

            BriviTor_WPF.Properties.Settings.Default.skipVersionNumber = "0.0.0.0";
            BriviTor_WPF.Properties.Settings.Default.Save();

            b_updateAvailable = false;

            UpdateCheckResult r = checkUrlForUpdate(upgradeURL);
            if (r == UpdateCheckResult.NoUpdateAvailable)
            {
                MessageBox.Show(String.Format(LocalizedResources.txtVersionIsUpToDate, System.Windows.Forms.Application.ProductVersion.ToString(), System.Windows.Forms.Application.ProductName));
            }
            else if (r == UpdateCheckResult.CheckFailed)
            {
                MessageBox.Show(LocalizedResources.txtCouldNotGetUpdateInfo, LocalizedResources.txtCouldNotGetUpdateInfoTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }

            return b_updateAvailable;
        }

        /// <summary>
        /// A static check that reads only the first line and ignores the skipped version. Any
        /// exception, such as a failed download, leaves the result false.
        /// </summary>
        public static bool newerVersionIsAvailable(String upgradeURL)
        {
            bool r = false;
            try
            {
                Assembly assem = Assembly.GetExecutingAssembly();
                WebClient client = new WebClient();
                Stream xmlUpdateStream = client.OpenRead(upgradeURL);
                StreamReader reader = new StreamReader(xmlUpdateStream);
                String newVersionNumberStr = reader.ReadLine();
                String downloadURLStr = reader.ReadLine();
                
                String localVersionStr = System.Windows.Forms.Application.ProductVersion;

                r = (CompareVersionStrings(localVersionStr, newVersionNumberStr) < 0);
                
                reader.Close();
                xmlUpdateStream.Close();
            }
            catch(Exception exc)
            {
                Console.WriteLine("{0} Exception caught.", exc);
            }
            return r;
        }

        public static Updater New(BitmapImage icon)
        {
            Updater u = new Updater(icon);
            return u;
        }

        /// <summary>
        /// Runs on the worker thread. When an update is shown, the callback is attached to Closed
        /// so it gets the value the buttons leave in shouldCloseProgram. Otherwise it is called at
        /// once, from this thread.
        /// </summary>
        private void threadStart_checkUrlForUpdateWithCallbackDelegate(String upgradeURL, UpdaterCallback callbackDel)
        {
           UpdateCheckResult r = checkUrlForUpdate(upgradeURL);
           if (r == UpdateCheckResult.UpdateIsAvailable)
           {
               this.Dispatcher.Invoke((Action)(() => { this.Closed += (s, e) => callbackDel.finishedCheckingForUpdate(this.shouldCloseProgram); }));
               return;
           }
           
           callbackDel.finishedCheckingForUpdate(this.shouldCloseProgram);
        }

        /// <summary>
        /// Returns at once; the check and the callback happen on the new thread.
        /// </summary>
        public void checkUrlForUpdateWithCallbackDelegate(String upgradeURL, UpdaterCallback callbackDel)
        {
            System.Threading.Thread t1 = new System.Threading.Thread(() => threadStart_checkUrlForUpdateWithCallbackDelegate(upgradeURL, callbackDel));
            t1.Start();
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            base.OnClosing(e);
        }

        /// <summary>
        /// Also runs on worker threads, hence the culture copy and the Dispatcher.Invoke for all
        /// window changes.
        /// </summary>
        public UpdateCheckResult checkUrlForUpdate(String upgradeURL)
        {
            System.Threading.Thread.CurrentThread.CurrentCulture = System.Windows.Forms.Application.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Windows.Forms.Application.CurrentCulture;

            // Stays CheckFailed when any exception is caught below.
            UpdateCheckResult result = UpdateCheckResult.CheckFailed;

            try
            {
                WebClient client = new WebClient();
                Stream xmlUpdateStream = client.OpenRead(upgradeURL);
                StreamReader reader = new StreamReader(xmlUpdateStream);
                
                String newVersionNumberStr = reader.ReadLine();
                this.newVersionNumStr = newVersionNumberStr;

                // A skipped version ends the check before downloadURL and b_updateAvailable are
                // touched.
                if (BriviTor_WPF.Properties.Settings.Default.skipVersionNumber == newVersionNumStr)
                {
                    // This version is marked as being skipped, don't check for new release
                    return UpdateCheckResult.NoUpdateAvailable;
                }

                downloadURL = reader.ReadLine();


                String updateListText = null;

                String localVersionStr = System.Windows.Forms.Application.ProductVersion;

                // A negative result means the local version is older; only then are the remaining
                // lines read as the update list.
                if (CompareVersionStrings(localVersionStr, newVersionNumberStr) < 0)
                {
                    updateListText = reader.ReadToEnd();
                    result = UpdateCheckResult.UpdateIsAvailable;
                }
                else
                {
                    result = UpdateCheckResult.NoUpdateAvailable;
                }

                reader.Close();
                xmlUpdateStream.Close();

                b_updateAvailable = (result == UpdateCheckResult.UpdateIsAvailable);
                if (b_updateAvailable)
                {
                    this.Dispatcher.Invoke((Action)(() =>
                    {
                        if (updateListText != null)
                        {
                            this.tb_UpdateList.Text = updateListText;
                        }
                        // A null URL, when the source ended after one line, leaves the button as
                        // it was; an empty URL hides it.
                        if (downloadURL != null) 
                        {
                            if (downloadURL.Length > 0)
                            {
                                this.btn_DownloadNow.Visibility = Visibility.Visible;
                            }
                            else
                            {
                                this.btn_DownloadNow.Visibility = Visibility.Hidden;
                            }
                        }
                        // The message gets the product name, the local version and the new
                        // version, in that order.
                        this.lbl_NewVersionAvailable.Text = String.Format(LocalizedResources.txtNewVersionIsAvailableMsg, System.Windows.Forms.Application.ProductName, System.Windows.Forms.Application.ProductVersion.ToString(), newVersionNumStr);

                        this.Show(); 
                    }));                    
                }

            }
            catch(Exception exc)
            {
                Console.WriteLine("{0} Exception caught.", exc);
            }

            return result;
        }

        private void btn_RemindMeLater_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }        

        private void btn_DownloadNow_Click(object sender, RoutedEventArgs e)
        {
            Downloader dl = new Downloader(programIcon);
            dl.Show();

            // Runs the whole download and install before this window closes, so Closed sees the
            // final value.
            shouldCloseProgram = dl.downloadAndInstallURL(downloadURL);

            Close();
        }

        private void btn_SkipThisVersion_Click(object sender, RoutedEventArgs e)
        {
            // A later checkUrlForUpdate whose first line equals this value reports
            // NoUpdateAvailable without comparing.
            BriviTor_WPF.Properties.Settings.Default.skipVersionNumber = newVersionNumStr;
            BriviTor_WPF.Properties.Settings.Default.Save();

            Close();
        }

        private void Updater_Shown(object sender, EventArgs e)
        {
          this.Title = System.Windows.Forms.Application.ProductName + " " + LocalizedResources.txtUpdater;
        }

        //Sample version = 0.1.3462.1

        static int CompareVersionStrings(string local, string remote)
        {
            // Equal strings, including both null, are 0. A null local counts as older and a null
            // remote as newer.
            if (local == remote)
                return 0;

            if (local == null)
                return -1;

            if (remote == null)
                return 1;

            string[] localVersionBlocks = local.Split('.');
            string[] remoteVersionBlocks = remote.Split('.');

            // Missing blocks count as 0, so 1.2 and 1.2.0 compare equal. 1.2 against 1.2.1 gives 0
            // against 1 in the third block, so -1.
            int maxBlockCount = Math.Max(localVersionBlocks.Length, remoteVersionBlocks.Length);

            for (int i = 0; i < maxBlockCount; i++)
            {
                int left = 0;
                if (i < localVersionBlocks.Length)
                {
                   // A local block that is not a number makes local older at once; the local side
                   // is tested before the remote one.
                   if (!int.TryParse(localVersionBlocks[i], out left))
                        return -1;
                }


                int right = 0;
                if (i < remoteVersionBlocks.Length)
                {
                    // A remote block that is not a number makes local newer, so no update is
                    // offered.
                    if (!int.TryParse(remoteVersionBlocks[i], out right))
                        return 1;
                }

                // Blocks compare as integers, so 1.10 is newer than 1.9, and 1.02 equals 1.2.
                if (left < right)
                   return  -1; 
                             
                if (left > right) 
                   return 1; 

 
            }

            return 0;
        }

    }
}
