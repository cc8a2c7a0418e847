/*
 * Holds two simple left/right text pair classes with the same shape, and the code-behind of a user
 * control whose constructor only loads its XAML.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
	class MediaTextInfo
	{
		public MediaTextInfo(String leftSide,
			String rightSide)
		{
			this.LeftSide = leftSide;
			this.RightSide = rightSide;
		}

		public String LeftSide { get; set; }
		public String RightSide { get; set; }
	}

	class OtherTextInfo
	{
		public OtherTextInfo(String leftSide,
			String rightSide)
		{
			this.LeftSide = leftSide;
			this.RightSide = rightSide;
		}

		public String LeftSide { get; set; }
		public String RightSide { get; set; }
	}

	/// <summary>
	/// Interaction logic for iePreviewOther.xaml
	/// </summary>
	internal partial class IEPreviewOther : System.Windows.Controls.UserControl
	{
		public IEPreviewOther()
		{
			InitializeComponent();
		}
	}
}
