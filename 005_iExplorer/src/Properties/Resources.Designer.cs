// The program's resources: blank placeholder images under the names the program reads
// (Images/*.png, listed in Resources.resx).
namespace iExplorer.Properties
{
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (ReferenceEquals(resourceMan, null))
                    resourceMan = new global::System.Resources.ResourceManager("iExplorer.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        /// <summary>
        /// The device library's assembly (stubs/IDeviceLibrary here), embedded so that App can load
        /// it by name.
        /// </summary>
        internal static byte[] IDeviceLibrary
        {
            get
            {
                using (var stream = typeof(Resources).Assembly.GetManifestResourceStream("iExplorer.Properties.IDeviceLibrary.dll"))
                using (var bytes = new global::System.IO.MemoryStream())
                {
                    stream.CopyTo(bytes);
                    return bytes.ToArray();
                }
            }
        }

        internal static global::System.Drawing.Bitmap AppIcon
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("AppIcon", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap Backups256
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("Backups256", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap Photos256
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("Photos256", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap Music256
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("Music256", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap Folder256
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("Folder256", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap FileIcon
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("FileIcon", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap iPodClassic
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("iPodClassic", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap cloud_photo
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("cloud_photo", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap quicktime_icon
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("quicktime_icon", resourceCulture))); }
        }
    }
}
