/*
 * Review page of the post-transfer window: one button opens a web page for writing a review, and
 * the other closes the owning window.
 */
using System.Windows;
using System.Windows.Controls;
using iExplorer.Utilities;


namespace iExplorer.Main_Window.Special_Views.Media.Post_Auto_Transfer
{
    /// <summary>
    /// Interaction logic for IEPostAutoTransferReviewPage.xaml
    /// </summary>
    internal partial class IEPostAutoTransferReviewPage : UserControl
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
            // Open Web Browser
            MPUtilities.OpenWebpageURL("http://download.cnet.com/iExplorer/3000-2141_4-10969335.html");
        }

        /// <summary>
        /// Relies on the window having set _parentWindow, since the parameterless constructor that
        /// XAML uses leaves it null.
        /// </summary>
        private void btn_Done_Click(object sender, RoutedEventArgs e)
        {
            _parentWindow.Close();
        }
    }
}
