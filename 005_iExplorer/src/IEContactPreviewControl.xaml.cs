/*
 * Lays out a contact card at run time as absolutely placed TextBlocks in grd_TextblockGrid: labels
 * on the left, values on the right, with separator lines between values and an optional map link.
 * Each column keeps a running Y offset that the Create methods read for placement and then
 * advance, so call ResetContactTextblocks before filling a card.
 */
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows;
using System;
using System.Diagnostics;
using System.Windows.Documents;
using System.Windows.Navigation;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEContactPreviewControl.xaml
	/// </summary>
	public partial class IEContactPreviewControl : UserControl
	{
		const int tbMinYPos = 37;
		const int tbYPosIncrementAmt = 28;
		/// <summary>
		/// Next top margin for each column; both are 0 until ResetContactTextblocks sets them to
		/// 37.
		/// </summary>
		int tbLeftCurrentYPos, tbRightCurrentYPos;
		private string _currentAddress = "";

		public string CurrentAddress
		{
			get
			{
				// Rewrites the stored field as well, so spaces become '+' for the map query
				// string, e.g. "1 Main St" gives "1+Main+St".
				_currentAddress = _currentAddress.Replace(" ", "+");
				return _currentAddress;
			}
			set
			{
				_currentAddress = value;
			}
		}

		public IEContactPreviewControl()
		{
			InitializeComponent();
		}

		public void ResetContactTextblocks()
		{
			grd_TextblockGrid.Children.Clear();
			tbLeftCurrentYPos = tbMinYPos;
			tbRightCurrentYPos = tbMinYPos;
		}

		/// <summary>
		/// Always adds a separator first, then a 50-high link block; with no address the link has
		/// no target.
		/// </summary>
		public void CreateGoogleMapsHyperlink(string rightHyperlink)
		{
			var url = "";

			//Create separator
			CreateRightSeparator();

			if (!String.IsNullOrEmpty(CurrentAddress))
			{
				url = "http://maps.google.com/maps?hl=en&q=" + CurrentAddress;
			}

			var txB = new TextBlock();
			txB.Height = 50;
			txB.Width = 222;
			txB.Margin = new Thickness(143, tbRightCurrentYPos, 45, 0);
			txB.VerticalAlignment = VerticalAlignment.Top;

			txB.FontFamily = new FontFamily("Arial");
			txB.FontSize = 14;

			txB.TextTrimming = TextTrimming.CharacterEllipsis;
			txB.Foreground = Brushes.White;

			var hlink = new Hyperlink() { NavigateUri = String.IsNullOrEmpty(url) ? null : new Uri(url) };
			hlink.Foreground = new SolidColorBrush(Color.FromRgb(43, 145, 175));
			hlink.Inlines.Add(rightHyperlink);
			hlink.RequestNavigate += Hyperlink_RequestNavigate;
			txB.Inlines.Add(hlink);

			txB.ToolTip = "Click to view in Google Maps";

			// Advances the left offset by 20 and the right by 48, and does not resize the
			// background rectangles.
			tbLeftCurrentYPos += 20;
			tbRightCurrentYPos += 48;

			this.grd_TextblockGrid.Children.Add(txB);
		}

		/// <summary>
		/// Opens the clicked link's URI through Process.Start.
		/// </summary>
		private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
		{
			Process.Start(e.Uri.ToString());
		}

		public void CreateRightSeparator()
		{
			var txB = new TextBlock();
			txB.Height = 28;
			txB.Width = 222;
			// Sits 21 above the current right offset, so it falls between the previous value and
			// the next one.
			txB.Margin = new Thickness(140, tbRightCurrentYPos - 21, 42, 0);
			txB.VerticalAlignment = VerticalAlignment.Top;

			txB.FontFamily = new FontFamily("Arial");
			txB.FontSize = 14;

			txB.Foreground = (Brush)this.FindResource("labelTextGradientBrush");
			txB.Text = "_________________________________________________________";

			this.grd_TextblockGrid.Children.Add(txB);
		}

		public void CreateLeftContactTextblock(string leftText)
		{
			var txB = new TextBlock();
			txB.Height = 28;
			txB.Width = 118;
			txB.Margin = new Thickness(6, tbLeftCurrentYPos, 0, 0);
			txB.VerticalAlignment = VerticalAlignment.Top;
			txB.HorizontalAlignment = HorizontalAlignment.Left;
			txB.FlowDirection = System.Windows.FlowDirection.RightToLeft;

			txB.FontFamily = new FontFamily("Arial");
			txB.FontSize = 14;

			txB.Foreground = (Brush)this.FindResource("labelTextGradientBrush");
			txB.TextTrimming = TextTrimming.CharacterEllipsis;
			txB.Text = leftText;

			tbLeftCurrentYPos += tbYPosIncrementAmt;
			this.grd_TextblockGrid.Children.Add(txB);
		}

		public void CreateRightContactTextblock(string rightText)
		{
			// The first value after a reset sits at 37 and gets no separator; each later value is
			// preceded by one.
			if (tbRightCurrentYPos != tbMinYPos)
			{
				CreateRightSeparator();
			}

			var txB = new TextBlock();
			txB.Height = 28;
			txB.Width = 222;
			txB.Margin = new Thickness(143, tbRightCurrentYPos, 45, 0);
			txB.VerticalAlignment = VerticalAlignment.Top;

			txB.FontFamily = new FontFamily("Arial");
			txB.FontSize = 14;

			txB.Foreground = (Brush)this.FindResource("labelTextGradientBrush");
			txB.TextTrimming = TextTrimming.CharacterEllipsis;
			txB.Text = rightText;

			tbRightCurrentYPos += tbYPosIncrementAmt;
			this.grd_TextblockGrid.Children.Add(txB);

			// Grows the three background rectangles to fit the right column: the first value moves
			// the offset from 37 to 65, giving 38; a second moves it to 93, giving 66.
			RoundedRectangle.Height = tbRightCurrentYPos - 27;
			RectangleNeedsStroke.Height = tbRightCurrentYPos - 27;
			RectangleNeedsStroke_Copy.Height = tbRightCurrentYPos - 27;
		}
	}
}
