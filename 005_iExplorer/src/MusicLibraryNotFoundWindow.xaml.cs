/*
 * Notifies the user that a music library was not found, closing with a true dialog result.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for MusicLibraryNotFoundWindow.xaml
    /// </summary>
    public partial class MusicLibraryNotFoundWindow : Window
    {
        public MusicLibraryNotFoundWindow()
        {
            InitializeComponent();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            this.DialogResult = true;
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Opens the clicked hyperlink's URI with the system's default handler.
            System.Diagnostics.Process.Start(e.Uri.ToString());
        }
    }
}
