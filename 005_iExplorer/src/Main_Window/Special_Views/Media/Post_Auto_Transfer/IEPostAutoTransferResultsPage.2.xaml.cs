/*
 * Lists recovered item counts as rows of two labels, a count in one stack panel and a name in the
 * other. It sends its two buttons to the owning window, which either shows the review screen or
 * closes.
 */
using System.Windows;
using System.Windows.Controls;


namespace iExplorer.Main_Window.Special_Views.Media.Post_Auto_Transfer
{
    /// <summary>
    /// Interaction logic for IEPostAutoTransferResultsPage.xaml
    /// </summary>
    internal partial class IEPostAutoTransferResultsPage : UserControl
    {
        public IEPostiTunesRecoverWindow _parentWindow;

        public IEPostAutoTransferResultsPage()
        {
            InitializeComponent();
        }

        public IEPostAutoTransferResultsPage(IEPostiTunesRecoverWindow ctrlParent)
        {
            // The parent is stored before InitializeComponent, and the panels are then emptied of
            // any children the XAML declared.
            _parentWindow = ctrlParent;

            InitializeComponent();

            stackPanel_Name.Children.Clear();
            stackPanel_Count.Children.Clear();
        }

        public void AddResultData(int itemCount, string itemName)
        {
            // A zero count adds no row, and every other call adds one label to each panel, so the
            // two panels stay row-aligned.
            if (itemCount == 0)
            {
                return;
            }

            Label labelItemCount = new Label();
            labelItemCount.FontSize = 14;
            labelItemCount.Content = itemCount.ToString();
            stackPanel_Count.Children.Add(labelItemCount);

            Label labelItemName = new Label();
            labelItemName.FontSize = 14;
            // Only an "s" is appended: (1, "Song") shows "Song" and (3, "Song") shows "Songs".
            string pluralItemName = itemName + ((itemCount == 1) ? "" : "s");
            labelItemName.Content = pluralItemName;
            stackPanel_Name.Children.Add(labelItemName);
        }

        private void btn_RateAndReview_Click(object sender, RoutedEventArgs e)
        {
            _parentWindow.ShowReviewScreen();
        }

        private void btn_FinishWithoutReviewing_Click(object sender, RoutedEventArgs e)
        {
            _parentWindow.Close();
        }
    }
}
