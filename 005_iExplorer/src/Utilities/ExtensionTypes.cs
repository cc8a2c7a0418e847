using System.Collections.Generic;

namespace iExplorer
{
    /// <summary>
    /// File extensions (lower case, with the dot) by the kind of file they name.
    /// </summary>
    public static class ExtensionTypes
    {
        public static readonly HashSet<string> Image = new HashSet<string> { ".jpg", ".jpeg", ".png", ".gif", ".bmp", ".tif", ".tiff", ".heic" };
    }
}
