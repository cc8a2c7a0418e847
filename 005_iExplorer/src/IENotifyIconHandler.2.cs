/*
 * Creates the application's notification-area icon once, loading iExplorer.ico from the
 * executable's directory, and hides the icon when the WPF application exits. Every call to
 * SetupIcon builds a new context menu with Show Window, Preferences and Quit entries that are
 * wired to static callbacks. Quit sets the IsQuitting flag before it requests shutdown.
 * Preferences and Show Window do nothing in silent mode.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Drawing;
using iExplorer.Utilities;
using System.IO;

namespace iExplorer
{
	class IENotifyIconHandler
	{
		#region DECLARATIONS
		public static System.Windows.Forms.NotifyIcon dockIcon;

		static bool g_isQuitting;
		#endregion

		public static void SetupIcon() {
			if(dockIcon == null) {
				dockIcon = new System.Windows.Forms.NotifyIcon();
				
				// SetIcon

				// get our directory
				string path = App.ExecutablePath;
				path = Path.GetDirectoryName(path);
				path = Path.Combine(path, "iExplorer.ico");
				dockIcon.Icon = new System.Drawing.Icon(path);
				dockIcon.Visible = true;

				// The exit handler is registered only inside this block, so it is attached once
				// together with the icon.
				Application.Current.Exit += new ExitEventHandler(Current_Exit);
			}
			
			// SetupMenu

			System.Windows.Forms.ContextMenuStrip menu = new System.Windows.Forms.ContextMenuStrip();
			// The menu is rebuilt and replaced even when the icon already exists.
			menu.Items.Add(new System.Windows.Forms.ToolStripMenuItem("Show Window", null, OnShowWindowSelected));
			menu.Items.Add(new System.Windows.Forms.ToolStripMenuItem("Preferences...", null, OnSettingsSelected));
			menu.Items.Add(new System.Windows.Forms.ToolStripSeparator());
			menu.Items.Add(new System.Windows.Forms.ToolStripMenuItem("Quit iExplorer", null, OnExitSelected));
			dockIcon.ContextMenuStrip = menu;
		}

		private static void Current_Exit(object sender, ExitEventArgs e) {
			if(dockIcon != null) {
				dockIcon.Visible = false;
			}
		}

		public static bool IsQuitting {
			get { return g_isQuitting; }
		}

		#region MENU CALLBACKS

		public static void OnIconClick(object sender, System.EventArgs e) {
		}

		public static void OnWelcomeSelected(object sender, System.EventArgs e) {
		}

		public static void OnSettingsSelected(object sender, System.EventArgs e) {
			if(App.IsSilentMode) return;
			IEPreferences.ShowPreferences();
		}

		public static void OnAboutSelected(object sender, System.EventArgs e) {
		}

		public static void OnNewWindowSelected(object sender, System.EventArgs e) {
			IEMainWindow.OpenNewWindow();
		}

		public static void OnShowWindowSelected(object sender, System.EventArgs e) {
			if(App.IsSilentMode) return;
			IEMainWindow.ShowAnyWindow();
		}

		/// <summary>
		/// The flag is set before Shutdown, so IsQuitting already reads true while the application
		/// exits.
		/// </summary>
		public static void OnExitSelected(object sender, System.EventArgs e) {
			g_isQuitting = true;
			Application.Current.Shutdown();
		}
		
		public static void TempAboutToExit(object sender, System.EventArgs e) {
			Console.Out.WriteLine("About to exit!!!");
		}


		#endregion // MENU CALLBACKS
	}
}
