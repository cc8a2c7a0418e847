/*
 * A click on any radio button enables the OK button, so OK becomes usable once a resolution has
 * been picked.
 */
using System.Windows;

namespace iExplorer.Main_Window.Special_Views.SMS
{
    internal partial class IESMSPDFResolutionDialog : Window
    {
        public IESMSPDFResolutionDialog()
        {
            InitializeComponent();
        }

        private void radio_Click(object sender, RoutedEventArgs e)
        {
            button_okay.IsEnabled = true;
        }

        private void okay_Click(object sender, RoutedEventArgs e)
        {
        }
    }
}
