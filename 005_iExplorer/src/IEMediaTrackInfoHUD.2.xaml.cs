/*
 * Provides one shared track-info window that is created on first use and later reused. Closing it
 * only hides it, so SharedInstance keeps returning the same window, and a left-button press
 * anywhere lets the user drag it.
 */
using iExplorer.Database_Parsing.Backups.Media;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEMediaTrackInfoHUD.xaml
	/// </summary>
	internal partial class IEMediaTrackInfoHUD : Window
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
		/// Whichever instance is constructed first becomes the shared one, even if it was created
		/// directly, so later SharedInstance calls return it rather than making another.
		/// </summary>
		public IEMediaTrackInfoHUD()
		{
			if (_sharedInstance == null)
			{
				_sharedInstance = this;
			}
			InitializeComponent();
		}


		private void Window_Closing(object sender , CancelEventArgs e)
		{
			e.Cancel = true;                // Don't actually close the window...
			this.Visibility = Visibility.Hidden;    // ...just hide it
		}

		private void Window_MouseDown(object sender , MouseButtonEventArgs e)
		{
			if (e.ChangedButton == MouseButton.Left)
				this.DragMove();
		}

		/// <summary>
		/// Close raises Window_Closing, which cancels the close and hides the window instead.
		/// </summary>
		private void btn_Close_Click(object sender , RoutedEventArgs e) { this.Close(); }
	}
}
