/*
 * Supplies WPF bindings with an image for a file-system item: a loaded special thumbnail when one
 * exists, otherwise an icon picked by file extension, or a default folder picture. Convert queues
 * items whose icon status is still Default with the thumbnail cache manager; on a later call, once
 * the status reads Loaded, it builds a BitmapImage and stores it on the item. Extension icons and
 * the two default images live in static fields shared by every binding and are filled on first
 * use. ConvertBack returns null.
 */
using System;
using System.Windows.Markup;
using System.Windows.Data;
using IDeviceLibrary;
using System.Drawing;
using System.Windows.Media.Imaging;
using System.Windows.Media;
using System.Windows.Interop;
using System.Collections.Generic;
using Imaging = System.Windows.Interop.Imaging;
using System.IO;

namespace iExplorer
{
    /// <summary>
    /// The private constructor and ProvideValue make markup use and the Instance property yield the
    /// same object built in the static constructor.
    /// </summary>
    public sealed class ThumbnailConverter : MarkupExtension, IValueConverter
    {
        private static readonly ThumbnailConverter mInstance;
        private static BitmapImage _defaultFolderImage = null;
        private static BitmapImage _defaultFileImage = null;
        /// <summary>
        /// Keyed by the extension string exactly as parsed, so "txt" and "TXT" become separate
        /// entries under the default ordinal comparer.
        /// </summary>
        private static Dictionary<string, ImageSource> _imageSourcesForExtensionIcons = new Dictionary<string, ImageSource>();

        public static ThumbnailConverter Instance
        {
            get
            {
                return mInstance;
            }
        }
        static ThumbnailConverter()
        {
            mInstance = new ThumbnailConverter();
        }
        private ThumbnailConverter() { }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return mInstance;
        }

        /// <summary>
        /// Decoded from the application resource on first access at 256x256, then reused for every
        /// later call.
        /// </summary>
        public static BitmapImage DefaultFolderImage
        {
            get
            {
                if (_defaultFolderImage == null)
                {
                    BitmapImage image = new BitmapImage();

                    image.BeginInit();
                    image.UriSource = new Uri("pack://application:,,,/Folder256.png");
                    image.DecodePixelWidth = 256;
                    image.DecodePixelHeight = 256;
                    image.EndInit();

                    _defaultFolderImage = image;
                }

                return _defaultFolderImage;
            }
        }
        public static BitmapImage DefaultFileImage
        {
            get
            {
                if (_defaultFileImage == null)
                {
                    BitmapImage image = new BitmapImage();

                    image.BeginInit();
                    image.UriSource = new Uri("pack://application:,,,/FileIcon.png");
                    image.DecodePixelWidth = 256;
                    image.DecodePixelHeight = 256;
                    image.EndInit();

                    _defaultFileImage = image;
                }

                return _defaultFileImage;
            }
        }

        /// <summary>
        /// Asks the shell for the icon tied to an extension by creating an empty file with that
        /// extension and extracting its associated icon. The result is cached, so this file work
        /// runs once per extension. A null extension yields the default file image.
        /// </summary>
        private static ImageSource getImageSourceWithFileExtension(string extension)
        {
            if (extension == null)
                return DefaultFileImage;

            if (!_imageSourcesForExtensionIcons.ContainsKey(extension))
            {
                // GetTempFileName already creates a file; ChangeExtension gives a second path,
                // e.g. "tmpAB12.tmp" with "jpg" becomes "tmpAB12.jpg", which File.Create makes
                // empty so the icon lookup has a real file.
                string tempPath = Path.ChangeExtension(Path.GetTempFileName(), extension);
                File.Create(tempPath).Dispose();
                using (var icon = System.Drawing.Icon.ExtractAssociatedIcon(tempPath))
                {
                    BitmapSource imageSource = Imaging.CreateBitmapSourceFromHIcon(
                                icon.Handle,
                                System.Windows.Int32Rect.Empty,
                                BitmapSizeOptions.FromEmptyOptions());
                    // Falls back to the default file image so the cache never stores null.
                    if (imageSource == null)
                        imageSource = DefaultFileImage;

                    _imageSourcesForExtensionIcons.Add(extension, imageSource);
                }
            }
            return _imageSourcesForExtensionIcons[extension];
        }

        /// <summary>
        /// Casts value directly, so a binding source that is not an IEFileSystemItem throws
        /// InvalidCastException.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            IEFileSystemItem iefsi = (IEFileSystemItem)value;

            // The first call for an item only queues it and falls through to the generic icon; the
            // thumbnail appears on a later call once the status is Loaded.
            if (iefsi.SpecialIconStatus == IESpecialIconStatus.Default)
                IEThumbnailCacheManager.AddFSIToQueue(iefsi);

            object returnVal = null;
            if (iefsi.SpecialIconStatus == IESpecialIconStatus.Loaded)
            {
                try
                {
                    if (iefsi.FSIType == FSItemType.Photo)
                    {
                        IEFSIPhoto photo = iefsi as IEFSIPhoto;
                        if (!photo.IsIOS5Photo && photo._bitmapThumbnail != null)
                        {
                            // The System.Drawing thumbnail is re-encoded as PNG so WPF can decode
                            // it; OnLoad reads the stream fully during EndInit.
                            MemoryStream memory = new MemoryStream();
                            photo._bitmapThumbnail.Save(memory, System.Drawing.Imaging.ImageFormat.Png);
                            // Rewinds the stream after Save, otherwise the decoder would start
                            // reading at the end.
                            memory.Position = 0;

                            BitmapImage bitmapImage = new BitmapImage();
                            bitmapImage.BeginInit();
                            bitmapImage.CacheOption = BitmapCacheOption.OnLoad;
                            bitmapImage.StreamSource = memory;

                            bitmapImage.EndInit();
                            iefsi.SpecialImage = bitmapImage;
                            return iefsi.SpecialImage; 
                        }
                    }

                    // Once SpecialImage is set, this block is skipped and the check below returns
                    // the stored image.
                    if (iefsi.SpecialImage == null && iefsi.SpecialIconPath != null)
                    {
                        BitmapImage bImg = new BitmapImage();
                        bImg.BeginInit();
                        bImg.UriSource = new Uri(Path.Combine(iefsi.SpecialIconPath), UriKind.RelativeOrAbsolute);

                        bImg.CreateOptions |= BitmapCreateOptions.IgnoreColorProfile;
                        bImg.DecodePixelWidth = 256;
                        bImg.DecodePixelHeight = 256;
                        bImg.EndInit();

                        iefsi.SpecialImage = bImg;
                        return iefsi.SpecialImage;
                    }

                    // With neither a path nor an image, the item is marked NotAvailable so later
                    // calls skip this branch.
                    if (iefsi.SpecialIconPath == null && iefsi.SpecialImage == null)
                        iefsi.SpecialIconStatus = IESpecialIconStatus.NotAvailable;
                    else
                        return iefsi.SpecialImage;
                }
                catch (NotSupportedException)
                {
                    // Unsupported image data marks the item NotAvailable and falls through to the
                    // extension or folder icon.
                    iefsi.SpecialIconStatus = IESpecialIconStatus.NotAvailable;
                }
            }

            if (!iefsi.IsDirectory)
            {
                string fileExtension = IDPathInfo.UnixGetPathExtension(iefsi.RelativePath);
                returnVal = getImageSourceWithFileExtension(fileExtension);
            }
            else
                returnVal = DefaultFolderImage;

            return returnVal;
        }

        public object ConvertBack(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            // The conversion is one-way; nothing is written back to the source.
            return null;
        }
    }
}
