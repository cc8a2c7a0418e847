using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for MPSpinnerApple.xaml
	/// </summary>
	internal partial class MPSpinnerApple : UserControl
	{
		/// <summary>
		/// Everything for this spinner is defined in its XAML.
		/// </summary>
		public MPSpinnerApple()
		{
			InitializeComponent();
		}
	}
}
