/*
 * Review page of the post-transfer window. One button opens an external review webpage and the
 * other closes the parent window, which only the second constructor sets.
 */
using System.Windows;
using System.Windows.Controls;



using iExplorer.Utilities;

namespace iExplorer.Main_Window.Special_Views.Media.Post_Auto_Transfer
{
  public partial class IEPostAutoTransferReviewPage : UserControl
  {
    public IEPostiTunesRecoverWindow _parentWindow;

    public IEPostAutoTransferReviewPage()
    {
      InitializeComponent();
    }
    
    public IEPostAutoTransferReviewPage(IEPostiTunesRecoverWindow ctrlParent)
    {
      _parentWindow = ctrlParent;
      InitializeComponent();
    }
        
    private void btn_WriteReview_Click(object sender, RoutedEventArgs e)
    {
      MPUtilities.OpenWebpageURL("http://download.cnet.com/iExplorer/3000-2141_4-10969335.html", false, null);
    }

    private void btn_Done_Click(object sender, RoutedEventArgs e)
    {
      _parentWindow.Close();
    }
    
  }
}
