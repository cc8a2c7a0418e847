/*
 * Design-time capacity bar that derives used space and usage fractions from fixed total and free
 * byte sizes and formats them for display. The total is 15.7 GB and the free space is 4.3 GB, so
 * used comes to 11.4 GB.
 */
using Humanizer;
using Humanizer.Bytes;
using System.ComponentModel;

namespace iExplorer.DesignInstances
{
	// for demo purposes only
	[AutoDependencyPropertyMarker.AutoDependencyProperty]
	public class DeviceCapacityBarDesignInstance : INotifyPropertyChanged
	{
		public ByteSize TotalCapacity => 16857746636.8.Bytes();

		public ByteSize FreeCapacity => 4617089843.2.Bytes();

		public ByteSize UsedCapacity => TotalCapacity.Subtract(FreeCapacity);

		/// <summary>
		/// A fraction from 0 to 1, not a percentage: 11.4 / 15.7 ≈ 0.726.
		/// </summary>
		public double PercentUsed => UsedCapacity.Bytes / TotalCapacity.Bytes;
		/// <summary>
		/// The trailing "*" follows WPF star-size syntax, so the used and free fractions can be
		/// written as proportional lengths.
		/// </summary>
		public string PercentUsedString => $"{PercentUsed}*";

		public string PercentFreeString => $"{1.0 - PercentUsed}*";

		/// <summary>
		/// Humanize with "#.#" keeps one decimal, giving "15.7 GB" here.
		/// </summary>
		public string TotalCapacityString => TotalCapacity.Humanize("#.#");

		public string FreeCapacityString => FreeCapacity.Humanize("#.#") + " Free";

		public string UsedCapacityString => UsedCapacity.Humanize("#.#") + " Used";

		public static DeviceCapacityBarDesignInstance SharedInstance
		{
			get;
		} = new DeviceCapacityBarDesignInstance();

		public event PropertyChangedEventHandler PropertyChanged;
		public virtual void OnPropertyChanged(string propertyName)
		{
			PropertyChangedEventHandler handler = this.PropertyChanged;
			if (handler != null)
				handler(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
