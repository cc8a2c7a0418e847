/*
 * Builds a two-column contact preview at runtime by adding TextBlocks to grd_TextblockGrid, with
 * labels on the left and values on the right. Each column keeps its own running top offset.
 * ResetContactTextblocks clears the grid and sets both offsets to 37, and every later call places
 * a block at the current offset and then advances it. Right-column rows after the first get a
 * separator line above them, and a right row also resizes the rounded rectangles to fit.
 * CreateGoogleMapsHyperlink adds a taller value that links to a maps search for CurrentAddress.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Navigation;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEContactPreviewControl.xaml
    /// </summary>
    internal partial class IEContactPreviewControl : UserControl
    {
        #region Class properties and ctor

        /// <summary>
        /// Starts empty, which CreateGoogleMapsHyperlink treats as having no address, so no link
        /// target is set.
        /// </summary>
        private string _currentAddress = "";
        public string CurrentAddress
        {
            // Each read turns spaces into '+' and stores the result back, so "1 Main St" becomes
            // "1+Main+St" for the maps query, and reading it again gives the same value.
            get
            {
                _currentAddress = _currentAddress.Replace(" ", "+");
                return _currentAddress;
            }
            set
            {
                _currentAddress = value;
            }
        }

        private const int tbMinYPos = 37; // ctor location #1 in grd_TextblockBackground
        private const int tbYPosIncrementAmt = 28; // amount to increment for next TB

        /// <summary>
        /// Top margins for the next left and right blocks, in pixels. They move independently, and
        /// the constructor leaves them at 0, so ResetContactTextblocks sets them to 37 before rows
        /// are added.
        /// </summary>
        private int tbLeftCurrentYPos;
        private int tbRightCurrentYPos;
        #endregion

        public IEContactPreviewControl()
        {
            InitializeComponent();
        }

        #region Generic ContactPreview functions

        /// <summary>
        /// Removes every generated block, including separators and links, and returns both columns
        /// to the first row position.
        /// </summary>
        internal void ResetContactTextblocks()
        {
            grd_TextblockGrid.Children.Clear();
            tbLeftCurrentYPos = tbMinYPos;
            tbRightCurrentYPos = tbMinYPos;
        }

        /// <summary>
        /// The separator is drawn first, at the current right Y position. An empty address leaves
        /// the URI text empty, and the link then has no target.
        /// </summary>
        public void CreateGoogleMapsHyperlink(string rightHyperlink)
        {
            string hyperlink = "";

            // Drawn 21 pixels above the current right offset, in the gap above this row.
            CreateRightSeparator();

            if (!String.IsNullOrEmpty(CurrentAddress))
            {
                hyperlink = "http://maps.google.com/maps?hl=en&q=" + CurrentAddress;
            }

            var tb = new TextBlock();
            tb.Height = 50;
            tb.Width = 222;
            // The 143-pixel left inset matches CreateRightContactTextblock, so the link lines up
            // with the other right-column values.
            tb.Margin = new Thickness(143, tbRightCurrentYPos, 45, 0);
            tb.VerticalAlignment = VerticalAlignment.Top;
            tb.FontFamily = new FontFamily("Arial");
            tb.FontSize = 14;
            tb.TextTrimming = TextTrimming.CharacterEllipsis;
            tb.Foreground = Brushes.White;

            // Then we create our new hyperlink
            Hyperlink link = new Hyperlink();
            // With no address the link shows the text but has no NavigateUri.
            if (!String.IsNullOrEmpty(hyperlink))
            {
                link.NavigateUri = new Uri(hyperlink);
            }
            link.Foreground = new SolidColorBrush(Color.FromRgb(43, 145, 175));
            link.Inlines.Add(rightHyperlink);
            link.RequestNavigate += new RequestNavigateEventHandler(Hyperlink_RequestNavigate);

            tb.Inlines.Add(link);
            tb.ToolTip = "Click to view in Google Maps";

            // Increment our Ypos values for multi-line address TBs
            tbLeftCurrentYPos += 20;
            // The link block is 50 high, so the right column moves 48 while the left moves only
            // 20. From a right offset of 65 the next right row goes to 113.
            tbRightCurrentYPos += 48;

            grd_TextblockGrid.Children.Add(tb);
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Passes the link's URI string to Process.Start, which opens it with the system's
            // default handler for that kind of address.
            System.Diagnostics.Process.Start(e.Uri.ToString());
        }

        /// <summary>
        /// Draws a line of underscores in the label gradient brush across the right column. It does
        /// not move either offset.
        /// </summary>
        public void CreateRightSeparator()
        {
            TextBlock tb = new TextBlock();
            tb.Height = tbYPosIncrementAmt;
            tb.Width = 222;
            // With the right offset at 65 the separator's top is 44, which places the line between
            // the previous value and this one.
            tb.Margin = new Thickness(140, tbRightCurrentYPos - 21, 42, 0);
            tb.VerticalAlignment = VerticalAlignment.Top;
            tb.FontFamily = new FontFamily("Arial");
            tb.FontSize = 14;
            tb.Foreground = (Brush)FindResource("labelTextGradientBrush");
            tb.Text = "_________________________________________________________";
            grd_TextblockGrid.Children.Add(tb);
        }

        /// <summary>
        /// The 118-pixel box uses right-to-left flow, so short labels sit against its right edge
        /// next to the value column. Long ones are cut off with an ellipsis.
        /// </summary>
        public void CreateLeftContactTextblock(string leftText)
        {
            // create our new textblock
            TextBlock tb = new TextBlock();
            tb.Height = tbYPosIncrementAmt;
            tb.Width = 118;
            tb.Margin = new Thickness(6, tbLeftCurrentYPos, 0, 0);
            tb.VerticalAlignment = VerticalAlignment.Top;
            tb.HorizontalAlignment = HorizontalAlignment.Left;
            tb.FlowDirection = FlowDirection.RightToLeft;
            tb.FontFamily = new FontFamily("Arial");
            tb.FontSize = 14;
            tb.Foreground = (Brush)FindResource("labelTextGradientBrush");
            tb.TextTrimming = TextTrimming.CharacterEllipsis;
            tb.Text = leftText;

            // increment our left current Y position value by 28px
            tbLeftCurrentYPos += 28;

            // add it to our grid (NOT the mask border)
            grd_TextblockGrid.Children.Add(tb);
        }

        public void CreateRightContactTextblock(string rightText)
        {
            // The first right row sits at 37 and gets no separator. Every later row is preceded by
            // one.
            if (tbRightCurrentYPos != tbMinYPos)
            {
                CreateRightSeparator();
            }

            // create our new textblock
            TextBlock tb = new TextBlock();
            tb.Height = tbYPosIncrementAmt; //28
            tb.Width = 222;
            tb.Margin = new Thickness(143, tbRightCurrentYPos, 45, 0);
            tb.VerticalAlignment = VerticalAlignment.Top;
            tb.FontFamily = new FontFamily("Arial");
            tb.FontSize = 14;
            tb.Foreground = (Brush)FindResource("labelTextGradientBrush");
            tb.TextTrimming = TextTrimming.CharacterEllipsis;
            tb.Text = rightText;

            // Advances by one 28-pixel row.
            tbRightCurrentYPos += 28;

            // The three rectangles are then set to the right offset minus 27. After one row that
            // is 65 - 27 = 38, and after two rows it is 93 - 27 = 66. CreateGoogleMapsHyperlink
            // does not resize them.
            grd_TextblockGrid.Children.Add(tb);

            // Resize our rounded rectangle accordingly
            RoundedRectangle.Height = tbRightCurrentYPos - 27;
            RectangleNeedsStroke.Height = tbRightCurrentYPos - 27;
            RectangleNeedsStroke_Copy.Height = tbRightCurrentYPos - 27;
        }

        #endregion
    }
}
