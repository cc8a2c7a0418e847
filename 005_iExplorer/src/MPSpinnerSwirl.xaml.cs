using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Effects;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for MPSpinnerSwirl.xaml
	/// </summary>
	internal partial class MPSpinnerSwirl : UserControl
	{
		/// <summary>
		/// The spinner's look and motion come entirely from its XAML.
		/// </summary>
		public MPSpinnerSwirl()
		{
			InitializeComponent();
		}  
	}
}
