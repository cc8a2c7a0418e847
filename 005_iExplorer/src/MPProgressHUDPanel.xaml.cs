/*
 * Panel that shows a status message set by its owner.
 */
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for MPProgressHUDPanel.xaml
	/// </summary>
	internal partial class MPProgressHUDPanel : UserControl
	{
		public MPProgressHUDPanel()
		{
			InitializeComponent();
			
		}

		/// <summary>
		/// Overwrites whatever status text was shown before.
		/// </summary>
		public void SetStatusText(string statusText)
		{
			lbl_BaseStatus.Content = statusText;
		}
	}
}
