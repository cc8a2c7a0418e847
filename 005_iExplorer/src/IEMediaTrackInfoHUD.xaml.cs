/*
 * Manages a floating info window that lives as one shared instance: SharedInstance creates it on
 * first use, and the constructor also registers the first window built directly. When the Closing
 * event fires, the window is hidden rather than closed, so the same object can be shown again. A
 * left-button press drags the window around.
 */
using iExplorer.Utilities;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media.Animation;
using System.Windows.Input;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEMediaTrackInfoHUD.xaml
    /// </summary>
    public partial class IEMediaTrackInfoHUD : Window
    {
        private static IEMediaTrackInfoHUD _sharedInstance;
        public static IEMediaTrackInfoHUD SharedInstance
        {
            get
            {
                if (_sharedInstance == null)
                {
                    _sharedInstance = new IEMediaTrackInfoHUD();
                }

                return _sharedInstance;
            }
        }

        /// <summary>
        /// Only the first instance constructed becomes the shared one; any later instance is a
        /// separate window that SharedInstance never returns.
        /// </summary>
        public IEMediaTrackInfoHUD()
        {
            if (_sharedInstance == null)
            {
                _sharedInstance = this;
            }

            InitializeComponent();
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // A closed WPF window cannot be shown again, so cancelling and hiding keeps the shared
            // instance reusable.
            e.Cancel = true;
            this.Visibility = Visibility.Hidden;
        }

        private Inline PreviewInfoLocationICloud()
        {
            // Builds a bold run of text with the single word "not" underlined, for display in a
            // flow-text element.
            Inline location = new Bold()
            {
                Inlines =
                {
                    new Run("iCloud (track "),
                    new Underline(new Run("not")),
                    new Run(" on device)")
                }
            };

            return location;
        }

        private void Window_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove needs the left button held down, so other buttons are ignored here.
            if (e.ChangedButton == MouseButton.Left)
            {
                DragMove();
            }
        }

        private void btn_Close_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }

}
