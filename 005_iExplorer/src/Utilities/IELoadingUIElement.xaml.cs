/*
 * Code-behind for the loading indicator control, which does nothing beyond building its XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace iExplorer.Utilities
{
    /// <summary>
    /// Interaction logic for IELoadingUIElement.xaml
    /// </summary>
    internal partial class IELoadingUIElement : UserControl
    {
        public IELoadingUIElement()
        {
            InitializeComponent();
        }
    }
}
