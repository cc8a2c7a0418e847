/*
 * Window code-behind that only loads its XAML-defined layout through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEQuickLookHUD.xaml
    /// </summary>
    internal partial class IEQuickLookHUD : Window
    {
		#region constructors
		public IEQuickLookHUD()
		{
			this.InitializeComponent();
		}
		#endregion
	}
}
