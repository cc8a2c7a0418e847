/*
 * Adds an ImageSource dependency property, null by default, to a standard button so styles and
 * bindings can supply its image; the static constructor registers it before any instance exists.
 */
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media;

namespace iExplorer
{
    class ImageButton : Button
    {
        public static readonly DependencyProperty ImageSourceProperty;

        static ImageButton()
        {
            ImageSourceProperty = DependencyProperty.Register("ImageSource", typeof(ImageSource), typeof(ImageButton), new UIPropertyMetadata(null));
        }

        public ImageSource ImageSource
        {
            get { return (ImageSource)GetValue(ImageSourceProperty); }
            set { SetValue(ImageSourceProperty, value); }
        }
    }
}
