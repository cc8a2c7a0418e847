/*
 * Sets up the WPF application: the constructor hooks a fatal-error handler and an assembly
 * resolver, and OnStartup migrates settings, decides silent mode, reads an optional automount path
 * from the arguments, sets the shutdown mode and then starts windows, the tray icon and background
 * services. Silent mode holds when a background flag was passed, when the saved no-window setting
 * is on at startup, or when a file named silentmode sits next to the executable. Static helpers
 * manage the per-user Run registry entry used for login startup and the Add/Remove Programs icon.
 * Version, debug and design-mode flags are computed once and kept in one shared DictionaryCache.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Deployment.Application;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Caching;
using System.Windows;
using System.Windows.Navigation;
using System.Windows.Threading;
using Microsoft.Win32;
using PGK.Extensions.Collections;
using iExplorer.Utilities;
using SharpRaven.Data;

namespace iExplorer
{
    public partial class App
    {
        /// <summary>
        /// Filled from the /automountany or /m argument in OnStartup; a ConcurrentBag lets other
        /// threads add or read entries without locking, but it keeps no order.
        /// </summary>
        private static readonly ConcurrentBag<string> _commandLine_automountPaths = new ConcurrentBag<string>();
        public static ConcurrentBag<string> CommandLine_AutomountPaths => _commandLine_automountPaths;
        /// <summary>
        /// Set in the constructor so static code can reach the running instance, for example as the
        /// dispatcher fallback in the unhandled-exception handler.
        /// </summary>
        public static App SharedInstance { get; private set; }
        /// <summary>
        /// Set once in OnStartup from the arguments and the saved no-window setting; it is false
        /// until then, so IsSilentMode read earlier reflects only the silentmode file.
        /// </summary>
        private static bool _silentMode_commandLine = false;
        private static FileLogger _logger;
        private static bool LogToFile = false;

        public App()
        {
            SharedInstance = this;

            // Registered first so that failures in any later startup code reach
            // CurrentDomain_UnhandledException.
            AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;

            // When the runtime cannot locate an assembly named IDeviceLibrary, it is loaded from
            // bytes embedded in the resources; returning null for any other name lets the normal
            // load failure proceed. Hooking it in the constructor puts it in place before code
            // that needs that library runs.
            System.AppDomain.CurrentDomain.AssemblyResolve += (sender, theArgs) 
                => new System.Reflection.AssemblyName(theArgs.Name).Name != "IDeviceLibrary" ? null 
                : System.Reflection.Assembly.Load(iExplorer.Properties.Resources.IDeviceLibrary);
        }

        /// <summary>
        /// With OnExplicitShutdown the process keeps running after the last window closes, so
        /// silent or background use leaves the app alive; otherwise closing the last window ends
        /// it. OnStartup calls this only after silent mode is decided.
        /// </summary>
        public static void UpdateShutdownModeFromPrefs()
        {
            try
            {
                Current.ShutdownMode = (IsSilentMode || iExplorer.Properties.Settings.Default.AllowInBackground)
                    ? ShutdownMode.OnExplicitShutdown
                    : ShutdownMode.OnLastWindowClose;
            }
            catch (Exception e)
            {
                e.CaptureException(ErrorLevel.Error);
            }
        }

        //Command line "silentmode" is temporary, as calling the App with "silentMode" will not
        //write to user settings.
        public static bool IsSilentMode => _silentMode_commandLine || _silentMode_fileExists;

        //Checks for the existence of a file "silentmode" in the root folder
        //This is essentially a secret "registry key" so that agents/scripts can trigger silent mode
        //without calling the App with the silentMode parameter
        private static bool _silentMode_fileExists
        {
            get
            {
                // The file is checked once per process: the first result is stored under this key
                // and later reads return the stored value, so creating or deleting the file only
                // takes effect on the next launch.
                const string CACHE_KEY = nameof(App) + "." + nameof(_silentMode_fileExists);
                if (Cache.Contains(CACHE_KEY))
                    return Cache.Retrieve<bool>(CACHE_KEY);

                // The file's contents are ignored; only its presence in the executable's folder
                // matters.
                bool exists = File.Exists( Path.Combine( Path.GetDirectoryName(ExecutablePath), "silentmode") );
                Cache.Store(CACHE_KEY, exists);
                return exists;
            }
        }

        protected override void OnStartup(StartupEventArgs e)
        {
            try
            {
                // Migrate settings from the previous version (this can only happen on the first run after an upgrade)
                if (iExplorer.Properties.Settings.Default.callUpgrade)
                {
                    // Upgrade copies values from the previous version's settings; clearing
                    // callUpgrade and saving keeps this from running on later launches. A failure
                    // is only reported as a warning, so startup continues with the current
                    // settings.
                    iExplorer.Properties.Settings.Default.Upgrade();
                    iExplorer.Properties.Settings.Default.callUpgrade = false;
                    iExplorer.Properties.Settings.Default.Save();
                }
            }
            catch (Exception upgradeException)
            {
                upgradeException.CaptureException(ErrorLevel.Warning);
            }

            if(LogToFile)
            {
                string dir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "iExplorer");
                new DirectoryInfo(dir).Create();
                _logger = new FileLogger(System.IO.Path.Combine(dir, "iExplorer-" + DateTime.Now.ToString("yyyyMMddTHHmmss") + ".log"));
            }
            // Because _silentMode_commandLine is still false here, this branch is driven only by
            // the silentmode file; setting OnLoginStartupDontOpenWindow also makes the check below
            // turn the command-line flag on.
            if (IsSilentMode)
            {
                //make sure background mode is on, so we close silently and cleanly
                iExplorer.Properties.Settings.Default.AllowInBackground = true;
                iExplorer.Properties.Settings.Default.OnLoginStartupDontOpenWindow = true;
            }

            //Check command line for silent mode
            //Note: at this time, app doesn't have a dispatcher, so can't show message boxes
            _silentMode_commandLine = e.Args.Any(x => x.In("/background", "background", "/b", "/silent")) ||
                                      iExplorer.Properties.Settings.Default.OnLoginStartupDontOpenWindow;

            // Runs after silent mode is fully decided, so background launches show no splash.
            ShowSplashIfNeeded();

            //Catch automount commandline
            int autoMountCommandLineIdx = ListExtensions.IndexOf(e.Args, (x => x.In("/automountany", "/m")));
            // The path must follow the flag: for args {"/m"} the index is 0 and Length 1 is not
            // greater than 1, so an exception is thrown and the rest of OnStartup is skipped. Only
            // the one returned index is used, so one path is added per launch.
            if (autoMountCommandLineIdx != -1) // indexOf not found returns minus one
            {
                // check if there are additional arguments after
                if (e.Args.Length <= autoMountCommandLineIdx + 1)
                    throw new Exception("automount parameter missing");
                string autoMountOption = e.Args[autoMountCommandLineIdx + 1];
                if (String.IsNullOrWhiteSpace(autoMountOption))
                    throw new Exception("automount parameter is invalid");
                // Backslashes become forward slashes, e.g. Media\Photos becomes Media/Photos,
                // before the path is queued.
                autoMountOption = autoMountOption.Replace("\\", "/");
                App.CommandLine_AutomountPaths.Add(autoMountOption);
            }


            // Called only now because IsSilentMode depends on _silentMode_commandLine, which is
            // set above.
            App.UpdateShutdownModeFromPrefs();

            // Both shared instances are read before any window opens; the locals are not used
            // again in this method.
            var RootFSI = IERootFSI.SharedInstance;
            var IEDeviceMgrInstance = IEDeviceManager.SharedInstance;

            if (!IsSilentMode)
            {
                IEMainWindow.ShowAnyWindow();
            }

            // The tray icon is set up whether or not a window was shown.
            IENotifyIconHandler.SetupIcon();

            // The low disk space check runs from the start (its timer began only with a copy or backup).
            iExplorer.Lib.LowDiskSpaceMonitor.SharedInstance.UpdateAvailableDiskSpace();



            // Does nothing unless this is the first run of a network-deployed install.
            SetAddRemoveProgramsIcon();

            AppUpdater.InstallSilentUpdateAsync();

            //Let the server know this app started.
            iExplorer.WebApi.Sessions.PostSession(null);

            if (RegistrationManager.AppIsNotRegistered)
            {
                var window = new IEWelcomeScreen();
                window.ShowModal();
            }
        }

        private void ShowSplashIfNeeded()
        {
            try
            {
                // Show(true, true) closes the splash automatically once the application has loaded
                // and keeps it topmost; a failure only logs a warning, so a missing image cannot
                // stop startup.
                if (!IsSilentMode)
                    new SplashScreen("Images/Splash.png")?.Show(true, true);
            }
            catch (Exception e)
            {
                e.CaptureException(ErrorLevel.Warning);
            }
        }

        #region Startup_Autorun_Registry

        /// <summary>
        /// True only when the Run value under the product name exactly equals
        /// BackgroundExecutablePath, so an entry pointing at a moved executable or lacking the
        /// /background flag counts as off. A missing key or any registry error gives false.
        /// </summary>
        public static bool IsAutorunSet()
        {
            try
            {
                var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Run", false);
                if (key == null)
                    return false;
                return (key.GetValue(ProductName) as String) == BackgroundExecutablePath;
            }
            catch (Exception e)
            {
                e.CaptureException(ErrorLevel.Warning);
                return false;
            }
        }

        public static bool SetAutorun(bool enable)
        {
            try
            {
                // Opened writable; if the Run key does not exist it is created, so enabling can
                // still succeed.
                var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Run", true);
                if (key == null)
                    key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Run");
                if (enable)
                    key.SetValue(ProductName, BackgroundExecutablePath, RegistryValueKind.String);
                else
                {
                    // Deletes only when a non-empty value is present, so disabling an entry that
                    // was never set is a no-op instead of an error from DeleteValue, which throws
                    // on a missing value when its second argument is true.
                    if (key.GetValue(ProductName, "").ToString() != "")
                        key.DeleteValue(ProductName, true);
                }
                // True means the write or delete went through; any exception is reported, written
                // to standard error and turned into false.
                return true;
            }
            catch (Exception e)
            {
                e.CaptureException(ErrorLevel.Error);
                System.Console.Error.WriteLine(e.Message);
                return false;
            }
        }

        public static string ExecutablePath => System.Windows.Forms.Application.ExecutablePath;

        /// <summary>
        /// Quoted so a path with spaces survives, e.g. "C:\Program Files\App\App.exe" /background;
        /// IsAutorunSet compares against this exact string.
        /// </summary>
        public static string BackgroundExecutablePath => "\"" + ExecutablePath + "\" /background";

        public static string ProductName => "iExplorer";

        #endregion Startup_Autorun_Registry

        #region Add/Remove Programs icon hack

        /// <summary>
        /// Runs only on the first run of a network-deployed (ClickOnce) install. It walks the
        /// per-user Uninstall subkeys, finds the first whose DisplayName equals the product name
        /// and points its DisplayIcon at the .ico file in the application's base directory. If the
        /// icon file or the Uninstall key is missing, nothing changes.
        /// </summary>
        private static void SetAddRemoveProgramsIcon()
        {
            // Find ApplicationDeployment version
            if (!ApplicationDeployment.IsNetworkDeployed || !ApplicationDeployment.CurrentDeployment.IsFirstRun)
                return;

            try
            {
                // Find ApplicationDeployment install location
                string iconPath = Path.Combine(new[]
                                        {
            AppDomain.CurrentDomain.BaseDirectory, "iExplorer.ico"
                                        });

                string productName = "iExplorer";

                // Check if file exists
                if (!File.Exists(iconPath))
                    return; // Leave Add/Remove Programs icon as default

                // Find Add/Remove Programs key
                RegistryKey myKey = Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall");
                if (myKey == null)
                    return;

                foreach (var subKeyName in myKey.GetSubKeyNames())
                {
                    // Subkeys are opened writable so DisplayIcon can be set; keys that cannot be
                    // opened or have no DisplayName are skipped.
                    var subkey = myKey.OpenSubKey(subKeyName, true);

                    if (subkey == null)
                        continue;

                    var val = subkey.GetValue("DisplayName");

                    if (val == null)
                        continue;

                    if (val.ToString() == productName)
                    {
                        subkey.SetValue("DisplayIcon", iconPath);

                        // Stops at the first matching entry, so only one is changed.
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                e.CaptureException(ErrorLevel.Error);
            }
        }

        #endregion Add/Remove Programs icon hack

        #region Error handling

        /// <summary>
        /// Reports the exception at Fatal level, then runs UI work synchronously on the active
        /// window's dispatcher, or the application's when there is no active window. Unless in
        /// silent mode it shows the message, using ExceptionObject.ToString() when the object is
        /// not an Exception, and then closes the active window. With no dispatcher at all, only the
        /// report happens.
        /// </summary>
        private void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            (e.ExceptionObject as Exception).CaptureException(ErrorLevel.Fatal);

            var dispatcher = IEMainWindow.ActiveWindow?.Dispatcher ?? App.SharedInstance?.Dispatcher;
            dispatcher?.Invoke(
                new Action(() =>
                {
                    if (!IsSilentMode)
                    {
                        string message = (e.ExceptionObject as Exception)?.Message ?? e.ExceptionObject.ToString();
                        MessageBox.Show("iExplorer encountered an error and needs to close. \n\n" + message,
                                      "iExplorer Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    IEMainWindow.ActiveWindow?.Close();
                }
            ));
        }

        #endregion Error handling

        #region Version and build type

        //version depends on whether the app is network deployed
        public static Version Version
        {
            // Whichever version is found first is kept for the rest of the process; if reading the
            // deployment version throws, the empty catch falls through to the executing assembly's
            // version.
            get
            {
                const string CACHE_KEY = nameof(App) + "." + nameof(Version);
                if (Cache.Contains(CACHE_KEY))
                    return Cache.Retrieve<Version>(CACHE_KEY);

                if (ApplicationDeployment.IsNetworkDeployed)
                {
                    try
                    {
                        Version v = ApplicationDeployment.CurrentDeployment.CurrentVersion;
                        Cache.Store(CACHE_KEY, v);
                        return v;
                    }
                    catch
                    {
                        // It can happen that this is not null but throws an exception...
                    }
                }

                Version version = Assembly.GetExecutingAssembly().GetName().Version;
                Cache.Store(CACHE_KEY, version);
                return version;
            }
        }

        // Returns the Version as string
        public static string VersionString => Version.ToString();

        public static bool IsDebugBuild
        {
            get
            {
                const string CACHECACHE_KEY = nameof(App) + "." + nameof(IsDebugBuild);
                if (Cache.Contains(CACHECACHE_KEY))
                    return Cache.Retrieve<bool>(CACHECACHE_KEY);

                // True when the assembly's DebuggableAttribute has JIT tracking enabled, as in
                // typical debug builds; with no such attribute FirstOrDefault yields false.
                bool b = Assembly.GetExecutingAssembly().GetCustomAttributes(false).OfType<DebuggableAttribute>().Select(
                        da => da.IsJITTrackingEnabled)
                        .FirstOrDefault();
                Cache.Store(CACHECACHE_KEY, b);
                return b;
            }
        }

        public bool isDebugBuild => IsDebugBuild;

        #endregion Version and build type

        #region Navigation

        protected override void OnLoadCompleted(NavigationEventArgs e)
        {
            base.OnLoadCompleted(e);
        }

        #endregion 

        #region Design Mode

        public static bool IsDesignMode
        {
            get
            {
                const string CACHECACHE_KEY = nameof(App) + "." + nameof(IsDesignMode);
                if (Cache.Contains(CACHECACHE_KEY))
                    return Cache.Retrieve<bool>(CACHECACHE_KEY);

                // A fresh DependencyObject carries only the default of the design-mode property,
                // which is true when running inside a designer host.
                bool b = DesignerProperties.GetIsInDesignMode(new DependencyObject());
                Cache.Store(CACHECACHE_KEY, b);
                return b;
            }
        }

        public static bool IsDebugOrDesign
        {
            get
            {
                const string CACHECACHE_KEY = nameof(App) + "." + nameof(IsDebugOrDesign);
                if (Cache.Contains(CACHECACHE_KEY))
                    return Cache.Retrieve<bool>(CACHECACHE_KEY);

                // A debug build gives true without checking design mode; otherwise the result
                // equals IsDesignMode. Either answer is cached.
                if (!IsDebugBuild)
                {
                    bool flag = IsDesignMode;
                    Cache.Store(CACHECACHE_KEY, flag);
                    return flag;
                }

                Cache.Store(CACHECACHE_KEY, true);
                return true;
            }
        }

        /// <summary>
        /// Shared by every cached property in this class; each uses a distinct key built from App
        /// and the property name.
        /// </summary>
        private static DictionaryCache Cache { get; } = new DictionaryCache();

        #endregion
    }
}
