/*
 * Empty class with only a parameterless constructor; it holds no state.
 */
using System.Windows;

using System.Windows.Controls;
using System.Windows.Controls.Primitives;



using System.Drawing.Imaging;

namespace iExplorer.Main_Window.Special_Views.Photos
{
	class IEPhotosControl
	{
		public IEPhotosControl() { }
	}
}
