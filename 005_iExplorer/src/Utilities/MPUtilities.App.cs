using System;
using System.ComponentModel;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using Humanizer;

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

        public static void FocusOnMainWindow(Window window = null) => (window ?? System.Windows.Application.Current?.MainWindow)?.Activate();

        public static bool ShiftPressed => (Keyboard.Modifiers & ModifierKeys.Shift) != 0;
        public static bool CtrlPressed => (Keyboard.Modifiers & ModifierKeys.Control) != 0;
        public static bool AltPressed => (Keyboard.Modifiers & ModifierKeys.Alt) != 0;

        public static bool CtrlOrShiftPressed => CtrlPressed || ShiftPressed;

        public static bool IsKeyAChar(Key key) => key >= Key.A && key <= Key.Z;
        public static bool IsKeyADigit(Key key) => (key >= Key.D0 && key <= Key.D9) || (key >= Key.NumPad0 && key <= Key.NumPad9);
            /// <summary>
        /// An image of the program's resources, by its path in them ("/Images/...").
        /// </summary>
        public static BitmapImage GetBitmapImageFromFilename(string path)
            => new BitmapImage(new Uri("pack://application:,,," + path, UriKind.Absolute));

        /// <summary>
        /// The dependency property a type registers under the given field name.
        /// </summary>
        public static DependencyProperty GetDependencyProperty(Type type, string fieldName)
            => type.GetField(fieldName, BindingFlags.Public | BindingFlags.Static | BindingFlags.FlattenHierarchy)?.GetValue(null) as DependencyProperty;

        /// <summary>
        /// " \"text\"" after a label, or nothing when there is no text.
        /// </summary>
        public static string ToQuotedOrEmpty(this string text) => string.IsNullOrEmpty(text) ? "" : " \"" + text + "\"";

        /// <summary>
        /// A size for people to read, e.g. "15.7 GB".
        /// </summary>
        public static string getSizeAsString(ulong bytes) => ((double)bytes).Bytes().Humanize("0.#");

        public static void RemoveDuplicates<T>(List<T> list)
        {
            var distinct = list.Distinct().ToList();
            list.Clear();
            list.AddRange(distinct);
        }

        /// <summary>
        /// The name with each character a file name can't hold replaced by "_".
        /// </summary>
        public static string DummyizeInvalidFileChars(string name)
            => new string(name.Select(c => Path.GetInvalidFileNameChars().Contains(c) ? '_' : c).ToArray());

        /// <summary>
        /// Creates the folder, or "name (2)", "name (3)", ... when it exists; returns the one created.
        /// </summary>
        public static string CreateAndIncrementFolder(string path)
        {
            var target = path.IncrementFilePathIfNeeded();
            Directory.CreateDirectory(target);
            return target;
        }

        /// <summary>
        /// Empties the program's temporary folder (at exit); files still in use stay.
        /// </summary>
        public static void CleanTempDir()
        {
            foreach (var entry in new DirectoryInfo(TempDirectory).EnumerateFileSystemInfos())
            {
                try
                {
                    if (entry is DirectoryInfo dir) dir.Delete(true); else entry.Delete();
                }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { }
            }
        }
    }
}
