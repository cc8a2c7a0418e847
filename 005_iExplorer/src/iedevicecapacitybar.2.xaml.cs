/*
 * Shows used and free space labels and sizes the fill image to the used fraction of the bar.
 */
using System.Windows;
using System.Windows.Controls;
using System.Data.SQLite;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEDeviceCapacityBar.xaml
	/// </summary>
	internal partial class IEDeviceCapacityBar : System.Windows.Controls.UserControl
	{
		public IEDeviceCapacityBar()
		{
			this.InitializeComponent();
		}

        public void SetCapacity(ulong totalCapacity, ulong freeSpace)
        {
            this.lbl_Free.Content = string.Format("{0} Free", Utilities.MPUtilities.getSizeAsString(freeSpace));
            this.lbl_Used.Content = string.Format("{0} Used", Utilities.MPUtilities.getSizeAsString((totalCapacity - freeSpace)));
            // The used fraction is one minus free over total: total 64 and free 16 give 0.75, so
            // the image is three quarters of the bar's Width.
            double percent = 1.0 - ((double)freeSpace / (double)totalCapacity);

            this.img_full.Width = this.Width * percent;
        }
	}
}
