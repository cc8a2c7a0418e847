/*
 * Dialog window that centers itself over its owner when loaded, opens clicked links with the
 * system's default handler, opens a purchase page with a fixed coupon, and closes on its close
 * button.
 */
using System;
using System.Windows;
using System.Diagnostics;
using System.Windows.Navigation;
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
            Process.Start(e.Uri.ToString());
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Needs Owner set before loading. It centers using the owner's Width and Height
            // against this window's ActualWidth and ActualHeight.
            Window parent = this.Owner;
            this.Left = parent.Left + (parent.Width - this.ActualWidth)/2;
            this.Top = parent.Top + (parent.Height - this.ActualHeight)/2;
        }

        private void btnBuy_Click_1(object sender, RoutedEventArgs e)
        {
            string url = "https://sites.fastspring.com/selmelin/instant/iexplorer?coupon=ADDITIONALKEY";
            MPUtilities.OpenWebpageURL(url);
        }

        
    }
}
