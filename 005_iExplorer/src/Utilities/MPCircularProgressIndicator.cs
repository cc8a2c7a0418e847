using System.Windows;
using System.Windows.Controls;

namespace iExplorer.Utilities
{
	/// <summary>
	/// The spinning "working" indicator of the loading overlays: a progress bar with no known end.
	/// </summary>
	public class MPCircularProgressIndicator : ProgressBar
	{
		public MPCircularProgressIndicator()
		{
			IsIndeterminate = true;
			Minimum = 0;
			Maximum = 1;
			Background = System.Windows.Media.Brushes.Transparent;
			BorderThickness = new Thickness(0);
		}
	}
}
