/*
 * Welcome tab code-behind. Hyperlinks open through MPUtilities.OpenWebpageURL, tagged "Welcome
 * Tab", and the backup button opens the shared backup access view.
 */
using iExplorer.Utilities;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace iExplorer.Main_Window.Special_Views
{
  public partial class WelcomeTab : UserControl
  {    
    public WelcomeTab()
    {
      InitializeComponent();
    }

    private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
    {
      MPUtilities.OpenWebpageURL(e.Uri.ToString(), true, "Welcome Tab");
      // Marks the navigation handled, so it is not routed on after the page has been opened.
      e.Handled = true;
    }

    private void btnBackupOverview_Click(object sender, RoutedEventArgs e)
    {
      IEBackupAccessFSI.SharedInstance.ActivateDirectory();
    }
    
  }

}
