using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Animation;
using Selmelin;
using iExplorer.Actions;
using System.Windows.Threading;

// UI Specific
using iExplorer.Utilities;


namespace iExplorer
{
	/// <summary>
	/// Main control subview.
	///   The root control for all views
	/// </summary>
	public partial class IEMainControl : UserControl
	{
		public readonly IEMainWindow ParentWindow;

		public readonly IETabControl iETabControl1;

		public IETransferDetailsControl iETransferDetailsControl1;

		#region constructors

		/// <summary>
		/// Constructor which loads the layout and places the tab control into myGrid.
		/// </summary>
		public IEMainControl(IEMainWindow parentWin)
		{
			this.ParentWindow = parentWin;
			InitializeComponent();
			this.iETabControl1 = new IETabControl(this);
			this.myGrid.Children.Add(iETabControl1);
		}
		#endregion
		public void UpdateFSI(IEFileSystemItem fsi)
		{
			iETabControl1.UpdateFSI(fsi);
		}

		public static IEMainControl ActiveMainControl
		{
			get
			{
				// Null when there is no active window.
				IEMainControl activeMainControl = null;
				IEMainWindow activeWindow = IEMainWindow.ActiveWindow;
				if (activeWindow != null)
				{
					activeMainControl = activeWindow.iEMainControl1;
				}
				return activeMainControl;
			}
		}
		private bool transferDetailsIsShown = false;

		/// <summary>
		/// Hides or shows the IETransferDteailsControl.  Currently placed inside the 
		/// Grid with name myGrid.
		/// The bottom bar provides a button to access this functionality
		/// </summary>
		public void ToggleTransferDetailsControl()
		{
			// The grid holds one child at a time, either the tabs or the transfer list.
			this.myGrid.Children.Clear();
			if (!this.transferDetailsIsShown)
			{
				if (this.iETransferDetailsControl1 == null)
					this.iETransferDetailsControl1 = new IETransferDetailsControl(this);
				// Copies the grid's Height and Width; if the grid has no explicit size these are
				// NaN and the child sizes automatically.
				this.iETransferDetailsControl1.Height = this.myGrid.Height;
				this.iETransferDetailsControl1.Width = this.myGrid.Width;
				this.myGrid.Children.Add(this.iETransferDetailsControl1);
			}
			else
			{
				this.myGrid.Children.Add(iETabControl1);
			}
			// Flipped last, so the flag describes what is now displayed.
			this.transferDetailsIsShown = !this.transferDetailsIsShown;
		}
	}
}
