using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media.Imaging;

namespace iExplorer
{
    /// <summary>
    /// The shell's icon for a kind of file (by extension), kept once made. Null where the shell
    /// gives none (as off Windows).
    /// </summary>
    public static class IconManager
    {
        private static readonly Dictionary<string, BitmapSource> _largeIcons = new Dictionary<string, BitmapSource>(StringComparer.OrdinalIgnoreCase);

        public static BitmapSource GetLargeIcon(string extension, bool isFile, bool isDirectory)
        {
            string key = (isDirectory ? "dir:" : "") + (extension ?? "");
            lock (_largeIcons)
            {
                BitmapSource icon;
                if (_largeIcons.TryGetValue(key, out icon)) return icon;
                icon = null;
                string tempFile = null;
                try
                {
                    // The shell needs a file of the kind: an empty one with the extension.
                    tempFile = Path.ChangeExtension(Path.GetTempFileName(), extension ?? "");
                    File.WriteAllBytes(tempFile, new byte[0]);
                    using (var shellIcon = System.Drawing.Icon.ExtractAssociatedIcon(tempFile))
                    {
                        icon = Imaging.CreateBitmapSourceFromHIcon(shellIcon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
                        icon.Freeze();
                    }
                }
                catch (Exception)
                {
                    icon = null;
                }
                finally
                {
                    try { if (tempFile != null) File.Delete(tempFile); } catch (IOException) { }
                }
                _largeIcons[key] = icon;
                return icon;
            }
        }
    }
}
