using System.Windows;
using System.Windows.Controls;
using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for BetaWindow.xaml
	/// </summary>
	internal partial class BetaWindow : Window
	{
		public BetaWindow()
		{
			this.InitializeComponent();
			
			// Insert code required on object creation below this point.
			this.btn_VisitSelmelin.Focus();
			// Saved as soon as the window is created, so the flag is stored however the window is
			// later closed.
			Properties.Settings.Default.SixFlags = true;
			Properties.Settings.Default.Save();
		}

		private void btn_VisitSelmelin_Click(object sender, RoutedEventArgs e)
		{
			// The tracking suffix from utmString is appended to the page address before opening
			// it.
			MPUtilities.OpenWebpageURL("http://www.vendor.example/iexplorer/"+MPUtilities.utmString());
			this.Close();
		}

		private void btn_Quit_Click(object sender, RoutedEventArgs e)
		{
			this.Close();
		}
	}
}
