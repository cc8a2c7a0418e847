/*
 * Creates a single tray icon with a menu to show the main window, open preferences or quit, and
 * hides the icon when the application exits. SetupIcon does nothing once the icon exists. Failures
 * while building it go to the bug tracker rather than propagating. The menu handlers go through
 * IEMainWindow.ShowAnyWindow, so a window is created if none is open.
 */
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Forms;
using iExplorer.Utilities;
using SharpRaven.Data;

namespace iExplorer
{
    class IENotifyIconHandler
    {
        public static System.Windows.Forms.NotifyIcon dockIcon;


        public static void SetupIcon()
        {
            try
            {
                if (dockIcon == null)
                {
                    // Configure icon for the taskbar
                    var notifyIconContextMenuStrip = new System.Windows.Forms.ContextMenuStrip();
                    notifyIconContextMenuStrip.Items.Add(new System.Windows.Forms.ToolStripMenuItem("Show Window", null, OnShowWindowSelected));
                    notifyIconContextMenuStrip.Items.Add(new System.Windows.Forms.ToolStripMenuItem("Preferences...", null, OnSettingsSelected));

                    notifyIconContextMenuStrip.Items.Add(new System.Windows.Forms.ToolStripSeparator());

                    notifyIconContextMenuStrip.Items.Add(new System.Windows.Forms.ToolStripMenuItem("Quit iExplorer", null, OnExitSelected));
                    // The icon file is loaded from the executable's directory. If loading throws,
                    // dockIcon stays null and a later SetupIcon call tries again; the Exit handler
                    // is registered only when creation succeeds.
                    dockIcon = new System.Windows.Forms.NotifyIcon()
                    {
                        Icon = new Icon(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(App.ExecutablePath), "iExplorer.ico")),
                        Visible = true,
                        ContextMenuStrip = notifyIconContextMenuStrip
                    };

                    System.Windows.Application.Current.Exit += Current_Exit;
                }
            }
            catch (Exception ex)
            {
                BugTracker.CaptureException(ex, ErrorLevel.Error);
            }
        }


        private static void Current_Exit(object sender, System.Windows.ExitEventArgs e)
        {
            if (dockIcon != null)
            {
                // Hiding the icon at exit removes it from the notification area instead of leaving
                // it behind.
                dockIcon.Visible = false;
            }
        }


        public static void OnSettingsSelected(object sender, EventArgs e)
        {
            var w = IEMainWindow.ShowAnyWindow();
            // The window's Show is still queued at this point. Setting SettingsIsOpen queues the
            // flyout update, which then opens the settings on that window.
            w.SettingsIsOpen = true;

        }
        
        public static void OnShowWindowSelected(object sender, EventArgs e)
        {
            IEMainWindow.ShowAnyWindow();
        }

        public static void OnExitSelected(object sender, EventArgs e)
        {
            System.Windows.Application.Current.Shutdown();
        }
    }
}
