/*
 * Code-behind for a window that opens its hyperlinks in the default browser, closes from its close
 * button, centres itself over its owner once loaded and opens a purchase page from its buy button.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Windows.Threading;
using iExplorer.Tasks;
using iExplorer.Utilities;

namespace iExplorer.Main_Window.Registration
{
    /// <summary>
    /// Interaction logic for IEPiracyWindow.xaml
    /// </summary>
    public partial class IEPiracyWindow : Window
    {
        public IEPiracyWindow()
        {
            InitializeComponent();
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Process.Start on a URI string hands it to the shell, which opens the registered
            // handler for the link.
            System.Diagnostics.Process.Start(e.Uri.ToString());
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            var win = this.Owner;
            // ActualWidth and ActualHeight are only known after layout, so centring happens on
            // Loaded; Owner must be set before showing, or win is null and this throws. Example:
            // owner Left 100 and Width 800, this window 400 wide, gives Left = 100 + (800 - 400) /
            // 2 = 300.
            this.Left = win.Left + (win.Width - this.ActualWidth) / 2;
            this.Top = win.Top + (win.Height - this.ActualHeight) / 2;
        }

        private void btnBuy_Click_1(object sender, RoutedEventArgs e)
        {
            MPUtilities.OpenWebpageURL("https://sites.fastspring.com/selmelin/instant/iexplorer?coupon=ADDITIONALKEY");
        }
    }
}
