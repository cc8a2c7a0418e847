/*
 * Shows a message in the central view area explaining that something is not supported, plus a
 * button that opens a web page. The two overridden properties only store their values and raise
 * change notifications. The constructor leaves both message lines blank until SetMessageText fills
 * them.
 */
using iExplorer.Utilities;

namespace iExplorer
{
    public partial class UnsupportedVersionControl : IECenterViewAreaUserControl
    {
        private FileSystemItem _currentParentFSI = null;
        public override FileSystemItem CurrentParentFSI
        {
            get { return _currentParentFSI; }
            set
            {
                // The static Equals handles null on either side and skips the notification when
                // the value is unchanged.
                if (Equals(_currentParentFSI, value)) return;
                _currentParentFSI = value;
                OnPropertyChanged(nameof(CurrentParentFSI));
            }
        }

        private string _filterText = "";
        public override string FilterText
        {
            get { return _filterText; }
            set
            {
                // The comparison is ordinal, so a change in letter case counts as a change, and
                // null differs from an empty string.
                if (string.Equals(_filterText, value, System.StringComparison.Ordinal)) return;
                _filterText = value;
                OnPropertyChanged(nameof(FilterText));
            }
        }

        public UnsupportedVersionControl()
        {
            InitializeComponent();
            tbUnsupportedMessageLine1.Text = "";
            tbUnsupportedMessageLine2.Text = "";
        }

        public void SetMessageText(string message)
        {
            tbUnsupportedMessageLine1.Text = message;
            // The second line is always this fixed hint, whatever message is passed.
            tbUnsupportedMessageLine2.Text = @"A newer version of iExplorer is available and may resolve this issue.";
        }

        private void btnVisitWebsite_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            MPUtilities.OpenWebpageURL("http://selmelin.com/iexplorer", false, null);
        }
    }
}
