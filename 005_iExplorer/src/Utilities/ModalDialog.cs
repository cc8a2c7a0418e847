using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace iExplorer
{
	/// <summary>
	/// The main window's overlay for its MDDialog (the register dialog and the other modal pages):
	/// shows the dialog over a dimmed window while there is one (one with IsOpen while it is open), and nothing otherwise.
	/// </summary>
	public class ModalDialog : ContentControl
	{
		public ModalDialog()
		{
			Background = new SolidColorBrush(Color.FromArgb(0x80, 0, 0, 0));
			HorizontalContentAlignment = HorizontalAlignment.Center;
			VerticalContentAlignment = VerticalAlignment.Center;
			Visibility = Visibility.Collapsed;
		}

		protected override void OnContentChanged(object oldContent, object newContent)
		{
			base.OnContentChanged(oldContent, newContent);
			BindingOperations.ClearBinding(this, VisibilityProperty);
			Visibility = newContent == null ? Visibility.Collapsed : Visibility.Visible;
			// A dialog that closes by its IsOpen (alerts, the register and notes password dialogs) takes the overlay with it.
			if (newContent?.GetType().GetProperty("IsOpen") != null)
				SetBinding(VisibilityProperty, new Binding("IsOpen") { Source = newContent, Converter = new BooleanToVisibilityConverter() });
		}
	}
}
