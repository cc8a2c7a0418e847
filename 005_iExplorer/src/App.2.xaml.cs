using System;
using System.IO;
using System.Windows;
using System.Reflection;
using Microsoft.Win32;
using System.Linq;
using iExplorer.Properties;
using System.Threading;

namespace iExplorer {
	/// <summary>
	/// Interaction logic for App.xaml
	/// </summary>
	public partial class App : Application {
		private static bool _isSilentMode = false;
		
		/// <summary>
		/// Hooked in the constructor so it is in place before OnStartup runs any code that may need
		/// IDeviceLibrary.
		/// </summary>
		public App() : base() {
			// Add assembly resolution for the IDevice library embedded in a differet executable file inside our resources
			AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler((object sender, ResolveEventArgs theArgs) => {
				AssemblyName aname = new AssemblyName(theArgs.Name);
				// Any other name returns null, which leaves the runtime's normal load failure in
				// place.
				if (aname.Name == "IDeviceLibrary") { return Assembly.Load(iExplorer.Properties.Resources.IDeviceLibrary); }
				return null;
			});
		}
		
		
		public static void UpdateShutdownModeFromPrefs() {
			// OnExplicitShutdown keeps the process alive after the last window closes, so it ends
			// only on an explicit Shutdown call.
			if((_isSilentMode) || Settings.Default.AllowInBackground) {
				Application.Current.ShutdownMode = ShutdownMode.OnExplicitShutdown;
			} else {
				Application.Current.ShutdownMode = ShutdownMode.OnLastWindowClose;
			}
		}

		public static bool IsSilentMode {
			get {
				return _isSilentMode;
			}
		}
		
		protected override void OnStartup(StartupEventArgs e) {
			string executablePath = Path.GetDirectoryName(ExecutablePath);
			string silentModeFilePath = Path.Combine(executablePath, "silentmode");
			// A "silentmode" file beside the executable forces background running; these settings
			// are changed in memory only.
			if(File.Exists(silentModeFilePath)) {
				_isSilentMode = true;
				Settings.Default.AllowInBackground = true;
				Settings.Default.OnLoginStartupDontOpenWindow = true;
			}
			
			//Not showing the main preference window, and showing a notifier instead. If the user very strongly wants the main window open automatically, they can.
			bool dontShowMainWindow = false;
			if(IsSilentMode) {
				dontShowMainWindow = true;
			} else if (e.Args.Contains("/background") || e.Args.Contains("background")) {
				if(Settings.Default.OnLoginStartupDontOpenWindow)
					dontShowMainWindow = true;
			}

            for (int i = 0; i < e.Args.Length; i++) {
				if (e.Args[i] == "/automountany") {
					// The next argument is the path and is consumed so the loop skips it; a
					// trailing "/automountany" is ignored.
					if (i < e.Args.Length - 1) {
						i++;
						var automountPath = e.Args[i];
						if ((automountPath.Length > 0)
							&& (automountPath.Contains(@"\Apps\")) // Must be from an Apps folder somewhere
							) {
							IEAutoMountItem.SetAnyAutoMount(automountPath);
						}
					}
				}
			}
			
			// get pointer to splash screen for manual closing
			if ( ! dontShowMainWindow) {
				var splashScreen = new SplashScreen("Images/Splash.png");
                // Topmost and not auto-closed; startup then blocks for a fixed two seconds before
                // closing with no fade.
                splashScreen.Show(false, true);
				Thread.Sleep(2000);
                splashScreen.Close(TimeSpan.Zero);
            }
			
			// Must follow the silent-mode check, since it reads the flag and setting set there.
			UpdateShutdownModeFromPrefs();

            string[] lizArgs = e.Args;
            if (lizArgs == null)
                Console.Out.WriteLine("No args!!!");
            else
            {
                Console.Out.WriteLine("{0} args:", lizArgs.Length);
                foreach (var s in lizArgs)
                    Console.Out.WriteLine("{0}", s);
            }
            

			{ // Startup Detection Section:
				bool shouldOpenNewWindow = !dontShowMainWindow;

				if (IsSilentMode) {
					// At startup in silent mode a window doesn't open
					shouldOpenNewWindow = false;
				}
				
				// Make shared objects be created at start-up time in case they need to respond to registry & system messages:
				_ = IERootFSI.SharedInstance;
				_ = IEDeviceManager.SharedInstance;

				if (shouldOpenNewWindow) {
					IEMainWindow.OpenNewWindow();
				}

				IENotifyIconHandler.SetupIcon();
			}
		}
		
		public static bool IsAutorunSet() {
			RegistryKey rk= Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Run", false);

			if (rk == null)
				return false;

			try {
				string value = (string)rk.GetValue(ProductName);

				// Only an exact match to the current quoted path counts, so an entry pointing
				// elsewhere reads as not set.
				return (value == BackgroundExecutablePath);
			} catch (Exception e) {
				Console.Error.WriteLine(e.Message);
				return false;
			}
		}

		public static bool SetAutorun(bool enable) {
			bool returnValue = true;
			
			RegistryKey rk = Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Run", true);
			if (rk == null) {
				rk = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Run");
			}
			try {
				if (enable) {
					rk.SetValue(ProductName, BackgroundExecutablePath, RegistryValueKind.String);

				} else if (rk.GetValue(ProductName, "").ToString() != "") {
					rk.DeleteValue(ProductName, true);
				}
			} catch (Exception e) {
				Console.Error.WriteLine(e.Message);
				return false;
			}
			
			return returnValue;
		}

		public static string ExecutablePath {
			get {
				return System.Windows.Forms.Application.ExecutablePath;
			}
		}

		public static string BackgroundExecutablePath { //With a space in the path, it must be quoted so that Windows can recognize where the executable path begins and where the command line arguments begin.
			get {
				return "\"" + ExecutablePath + "\" /background";
			}
		}

		public static string ProductName {
			get {
				return "iExplorer";
			}
		}
	}
}
