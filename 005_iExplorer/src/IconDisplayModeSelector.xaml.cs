/*
 * IconDisplayModeSelector connects a slider value to a MainTabControl's IconDisplayMode. The value
 * is truncated to an int and cast to the enum, and buttons set it from their Tag.
 * ThumbnailConverter is a single converter instance, also usable as a XAML markup extension, that
 * turns a FileSystemItem into an image. It queues items whose thumbnail hasn't been checked,
 * returns a loaded special image or one read from SpecialIconPath, and otherwise falls back to a
 * per-extension shell icon cached in a dictionary or to the default folder image.
 */
using iExplorer.Utilities;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

namespace iExplorer
{
    /// <summary>
    /// This is the small slider at bottom right of third-party software that looks like Windows Explorer
    /// that lets you toggle between large icons, small icons, and tiny icons.  It becomes enabled when you are in that view.
    /// </summary>
    public partial class IconDisplayModeSelector : UserControl, INotifyPropertyChanged
    {

        public MainTabControl tabItemControl { get; }


        public double SliderValue
        {
            get { return _SliderValue; }
            set
            {
                // The equality check stops a repeated value from being pushed to the tab control
                // again. The tab is updated before the notification is raised.
                if (_SliderValue == value) return;

                _SliderValue = value;
                OnSliderValueChanged();
                OnPropertyChanged("SliderValue");

            }
        }

        private void OnSliderValueChanged()
        {
            // Casting the double to int truncates toward zero, so 1.7 becomes 1 and selects the
            // enum member whose value is 1.
            this.tabItemControl.IconDisplayMode = (ExplorerIconDisplayMode)(int)SliderValue;
        }


        #region Fields
		
		private double _SliderValue;


        #endregion Fields

        public IconDisplayModeSelector(MainTabControl ti)
        {
            this.tabItemControl = ti;
            // This runs before InitializeComponent. With the default mode value of 0 it returns
            // early; any other value is written straight back to the tab.
            this.SliderValue = (int)this.tabItemControl.IconDisplayMode;
            InitializeComponent();
        }

        private void btn_Click(object sender, RoutedEventArgs e)
        {
            // Each button's Tag must be a numeric string; for example, "2" becomes 2.0 and selects
            // mode 2.
            this.SliderValue = double.Parse((sender as Button).Tag.ToString());
        }


        #region Notify

        public event PropertyChangedEventHandler PropertyChanged;
        public virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion Notify


    }




    public sealed class ThumbnailConverter : MarkupExtension, System.Windows.Data.IValueConverter
    {
        /// <summary>
        /// Builds the singleton, both default images and the icon cache once, before any member is
        /// used.
        /// </summary>
        static ThumbnailConverter()
        {
            mInstance = new ThumbnailConverter();

            DefaultFolderImage = MPUtilities.CreateBitmapSourceFromGdiBitmap(Properties.Resources.Folder256);
            DefaultFileImage = MPUtilities.CreateBitmapSourceFromGdiBitmap(Properties.Resources.FileIcon);
            _imageSourcesForExtensionIcons = new Dictionary<string, ImageSource>();
        }

        private ThumbnailConverter()
        {
        }

        private static readonly ThumbnailConverter mInstance;

        public static ThumbnailConverter Instance
        {
            get
            {
                return mInstance;
            }
        }

        /// <summary>
        /// Returns the singleton, so XAML uses of the extension share one converter and one icon
        /// cache.
        /// </summary>
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return mInstance;
        }

        public static System.Windows.Media.Imaging.BitmapSource DefaultFolderImage { get; }
        public static System.Windows.Media.Imaging.BitmapSource DefaultFileImage { get; }

        private static Dictionary<string, ImageSource> _imageSourcesForExtensionIcons;

        /// <summary>
        /// Icons are cached per extension string. The dictionary uses the default comparer, so
        /// ".JPG" and ".jpg" get separate entries. A null extension returns DefaultFileImage
        /// without touching the cache.
        /// </summary>
        private static ImageSource getImageSourceWithFileExtension(string extension)
        {
            if (extension != null)
            {
                if (!_imageSourcesForExtensionIcons.ContainsKey(extension))
                {
                    // GetTempFileName creates a file, and ChangeExtension gives a path with the
                    // wanted extension, such as "x.tmp" becoming "x.jpg". Creating that file lets
                    // ExtractAssociatedIcon return the icon the shell associates with the
                    // extension.
                    var relPath = System.IO.Path.ChangeExtension(System.IO.Path.GetTempFileName(), extension);
                    var fs = System.IO.File.Create(relPath);
                    using (System.Drawing.Icon sysicon = System.Drawing.Icon.ExtractAssociatedIcon(relPath))
                    {
                        var retVal = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(sysicon.Handle, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
                        if (retVal == null)
                        {
                            retVal = DefaultFileImage;
                        }
                        _imageSourcesForExtensionIcons.Add(extension, retVal);
                    }
                }

                return _imageSourcesForExtensionIcons[extension];
            }
            else
            {
                return DefaultFileImage;
            }
        }

        // Gets the thumbnail, queuing it for loading if that hasn't been done yet.
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The bound value must be a FileSystemItem.
            var realVal = (FileSystemItem)value;

            #region Force async thumbnail load if it hasn't been done.
            // Queuing does not wait for the load. This call still continues with the current
            // status and returns the fallback icon.
            if (realVal.SpecialIconStatus == IESpecialIconStatus.NotChecked)
            {
                IEThumbnailCacheManager.AddFSIToQueue(realVal);
            }
            #endregion Force async thumbnail load if it hasn't been done.

            object retVal = null;

            if (realVal.SpecialIconStatus == IESpecialIconStatus.Loaded)
            {
                try
                {
                    if (realVal.FSIType == FSItemType.Photo)
                    {
                        // The library's newer photo items (AssetFSI) are no IEFSIPhoto: their picture is
                        // the thumbnail file's, read below from SpecialImage or SpecialIconPath.
                        var tempPhotoVal = realVal as IEFSIPhoto;
                        if (tempPhotoVal?.IsIOS5Photo == false && tempPhotoVal._bitmapThumbnail != null)
                        {
                            // The thumbnail bitmap is encoded to PNG in memory. CacheOption OnLoad
                            // decodes it fully at EndInit, and the result is stored in
                            // SpecialImage.
                            System.IO.MemoryStream ms = new System.IO.MemoryStream();
                            tempPhotoVal._bitmapThumbnail.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                            ms.Position = 0;
                            System.Windows.Media.Imaging.BitmapImage bImg = new System.Windows.Media.Imaging.BitmapImage();
                            bImg.BeginInit();
                            bImg.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad;
                            bImg.StreamSource = ms;
                            bImg.EndInit();
                            realVal.SpecialImage = bImg;
                            return realVal.SpecialImage;
                        }
                    }

                    if (realVal.SpecialImage == null && realVal.SpecialIconPath != null)
                    {
                        // Path.Combine with a single argument returns that path unchanged.
                        var uri = new Uri(System.IO.Path.Combine(realVal.SpecialIconPath), UriKind.RelativeOrAbsolute);

                        var bImg = new System.Windows.Media.Imaging.BitmapImage();
                        bImg.BeginInit();
                        bImg.UriSource = uri;
                        bImg.CreateOptions = bImg.CreateOptions | System.Windows.Media.Imaging.BitmapCreateOptions.IgnoreColorProfile;
                        // Setting both width and height decodes the image at 256 by 256 pixels,
                        // which keeps memory bounded for large pictures.
                        bImg.DecodePixelWidth = 256;
                        bImg.DecodePixelHeight = 256;
                        bImg.EndInit();

                        realVal.SpecialImage = bImg;
                        return realVal.SpecialImage;
                    }
                    else if (realVal.SpecialIconPath == null && realVal.SpecialImage == null)
                    {
                        // A Loaded status with neither an image nor a path is turned into
                        // NotAvailable, and the code falls through to the generic icon.
                        realVal.SpecialIconStatus = IESpecialIconStatus.NotAvailable;
                    }
                    else
                    {
                        return realVal.SpecialImage;
                    }
                }
                catch (NotSupportedException)
                {
                    // Image and URI errors of this type mark the item NotAvailable so that the
                    // generic icon is used.
                    realVal.SpecialIconStatus = IESpecialIconStatus.NotAvailable;
                }
            }

            // If an icon is NotAvailable or NotChecked we show the following.
            #region Fall through icon handling
            if (!realVal.IsDirectory)
            {
                // The extension is taken from RelativePath and goes through the per-extension icon
                // cache.
                retVal = getImageSourceWithFileExtension(System.IO.Path.GetExtension(realVal.RelativePath));
            }
            else
            {
                retVal = DefaultFolderImage;
            }
            #endregion Fall through icon handling

            // At this point in the execution, the function has determined that a huge
            // folder/file icon should be returned since a special icon was _not_ returned.
            return retVal;
        }



        /// <summary>
        /// The conversion is one-way only; ConvertBack always returns null.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }


    }


}
