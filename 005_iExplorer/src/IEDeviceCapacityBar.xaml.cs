/*
 * Shows a device's storage as a bar. Total and free space are held as ByteSize dependency
 * properties. Used space, the used fraction, grid-length strings and readable labels are all
 * worked out from those two on each read and never stored. Because of that, every change to either
 * input raises PropertyChanged for its dependents, both in the CLR setters and in the shared
 * dependency-property callback.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using Humanizer.Bytes;
using System.ComponentModel;
using System.Windows;
using Humanizer;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEDeviceCapacityBar.xaml
    /// </summary>
    public partial class IEDeviceCapacityBar : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Shows a device's capacity and free space, both in bytes.
        /// </summary>
        public void SetCapacity(ulong totalCapacity, ulong freeSpace)
        {
            // Total is set before free, and each assignment raises its own notifications, so
            // between the two calls the derived values combine the new total with the old free
            // space.
            TotalCapacity = ByteSize.FromBytes(totalCapacity);
            FreeCapacity = ByteSize.FromBytes(freeSpace);
        }

        public ByteSize TotalCapacity
        {
            get
            {
                return (ByteSize)GetValue(TotalCapacityProperty);
            }
            set
            {
                // Returns without notifying when the value is unchanged. SetValue also runs
                // OnValueChanged, which raises the string names, and the calls after it add
                // UsedCapacity and the property itself. XAML and bindings call SetValue directly
                // and skip this setter, so in that case only OnValueChanged's names are raised.
                if (EqualityComparer<ByteSize>.Default.Equals(TotalCapacity, value)) return;
                SetValue(TotalCapacityProperty, value);
                OnPropertyChanged("UsedCapacity");
                OnPropertyChanged("PercentUsed");
                OnPropertyChanged("PercentUsedString");
                OnPropertyChanged("PercentFreeString");
                OnPropertyChanged("UsedCapacityString");
                OnPropertyChanged("TotalCapacityString");
                OnPropertyChanged("TotalCapacity");
            }
        }

        public ByteSize FreeCapacity
        {
            get
            {
                return (ByteSize)GetValue(FreeCapacityProperty);
            }
            set
            {
                if (EqualityComparer<ByteSize>.Default.Equals(FreeCapacity, value)) return;
                SetValue(FreeCapacityProperty, value);
                OnPropertyChanged("UsedCapacity");
                OnPropertyChanged("PercentUsed");
                OnPropertyChanged("PercentUsedString");
                OnPropertyChanged("PercentFreeString");
                OnPropertyChanged("UsedCapacityString");
                OnPropertyChanged("FreeCapacityString");
                OnPropertyChanged("FreeCapacity");
            }
        }

        public ByteSize UsedCapacity
        {
            // Example: 64 GB total and 16 GB free give 48 GB used.
            get { return TotalCapacity.Subtract(FreeCapacity); }
        }

        public double PercentUsed
        {
            // This is a fraction from 0 to 1, not a percentage: 48 GB used of 64 GB gives 0.75. A
            // zero total makes it 0/0, which is NaN for doubles.
            get { return UsedCapacity.Bytes / TotalCapacity.Bytes; }
        }

        public string PercentUsedString
        {
            // The trailing * turns the fraction into a star-sized grid length, e.g. "0.75*".
            // PercentFreeString gives the "0.25*" remainder, so the two split a row in proportion.
            get { return $"{PercentUsed}*"; }
        }
        public string PercentFreeString
        {
            get { return $"{1.0 - PercentUsed}*"; }
        }

        public string TotalCapacityString
        {
            get { return TotalCapacity.Humanize("#.#"); }
        }
        public string FreeCapacityString
        {
            get { return FreeCapacity.Humanize("#.#") + " Free"; }
        }
        public string UsedCapacityString
        {
            // The #.# format keeps at most one decimal place, and Humanizer chooses and appends
            // the unit.
            get { return UsedCapacity.Humanize("#.#") + " Used"; }
        }

       

        /// <summary>
        /// Both defaults are 16 GB, so before SetCapacity runs the bar shows nothing used and a 0*
        /// / 1* split.
        /// </summary>
        public static readonly DependencyProperty TotalCapacityProperty =
         DependencyProperty.Register("TotalCapacity", typeof(ByteSize), typeof(IEDeviceCapacityBar), new UIPropertyMetadata(16.Gigabytes(), new PropertyChangedCallback(OnValueChanged)));

        public static readonly DependencyProperty FreeCapacityProperty =
         DependencyProperty.Register("FreeCapacity", typeof(ByteSize), typeof(IEDeviceCapacityBar), new UIPropertyMetadata(16.Gigabytes(), new PropertyChangedCallback(OnValueChanged)));

        private static void OnValueChanged(DependencyObject d,
            DependencyPropertyChangedEventArgs e)
        {
            // Runs for changes to either property, including SetValue calls that bypass the CLR
            // setters. UsedCapacity and the two raw capacity names are not in this list.
            IEDeviceCapacityBar dcb = d as IEDeviceCapacityBar;
            new List<string>()
            {
                "PercentUsedString",
                "PercentFreeString",
                "TotalCapacityString",
                "FreeCapacityString",
                "UsedCapacityString",
                "PercentUsed"
            }.ForEach(x => dcb.OnPropertyChanged(x));
        }

        public event PropertyChangedEventHandler PropertyChanged;
        public void OnPropertyChanged(string name)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(name));
            }
        }


        public IEDeviceCapacityBar()
        {
            InitializeComponent();
        }
    }
}
