using System;
using System.ComponentModel;
using System.IO;
using System.Windows.Input;

namespace iExplorer.Utilities
{
    // What the windows use of the app helpers: the purchase page, settings defaults, the main
    // window's focus and the keyboard state.
    public static partial class MPUtilities
    {
        /// <summary>
        /// Opens the vendor's purchase page in the browser; the feature that asked for
        /// registration goes with it as the tracking content.
        /// </summary>
        public static void OpenPurchasePageURLInBrowser(string featureName = null)
            => OpenWebpageURL("https://www.vendor.example/iexplorer/buy", true, featureName ?? "Unknown");

        /// <summary>
        /// The folder the program runs from (its files beside it, e.g. the licence text).
        /// </summary>
        public static string AppDirectory => Path.GetDirectoryName(typeof(MPUtilities).Assembly.Location);

        /// <summary>
        /// Sets the named setting back to its default value (not saved).
        /// </summary>
        public static void RestoreDefaultValueForSetting(string settingName)
        {
            var property = Properties.Settings.Default.Properties[settingName];
            if (property == null) return;
            Properties.Settings.Default[settingName] = property.DefaultValue is string text && property.PropertyType != typeof(string)
                ? TypeDescriptor.GetConverter(property.PropertyType).ConvertFromInvariantString(text)
                : property.DefaultValue;
        }

        public static void FocusOnMainWindow() => System.Windows.Application.Current?.MainWindow?.Activate();

        public static bool ShiftPressed => (Keyboard.Modifiers & ModifierKeys.Shift) != 0;
        public static bool CtrlPressed => (Keyboard.Modifiers & ModifierKeys.Control) != 0;
        public static bool AltPressed => (Keyboard.Modifiers & ModifierKeys.Alt) != 0;

        public static bool IsKeyAChar(Key key) => key >= Key.A && key <= Key.Z;
        public static bool IsKeyADigit(Key key) => (key >= Key.D0 && key <= Key.D9) || (key >= Key.NumPad0 && key <= Key.NumPad9);
    }
}
