/*
 * Code-behind for a photo details user control that only loads its layout and adds no behavior.
 */
using System.Windows;

using iExplorer.Database_Parsing.Backups.Photos;

using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace iExplorer.Main_Window.Special_Views.Photos
{
	/// <summary>
	/// Interaction logic for IEPhotosDetailsControl.xaml
	/// </summary>
	internal partial class IEPhotosDetailsControl : UserControl
	{
		public IEPhotosDetailsControl()
		{
			InitializeComponent();

		}
	}
}
