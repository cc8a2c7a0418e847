using System;
using System.Globalization;
using System.Windows.Data;

namespace iExplorer.Main_Window.Main_View_Area.Tab_View.Explorer_View
{
    /// <summary>
    /// Converter to make an item appear faded if it needs download to see.
    /// </summary>
    class AvailabilityOpacityConverter : IValueConverter
    {
        /// <summary>
        /// The value must be a bool; null or any other type throws on the cast. An available item
        /// draws at full opacity and an unavailable one at half.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            bool isAvailable = (bool)value;
            return isAvailable ? 1.0 : 0.5;
        }

        /// <summary>
        /// This converter works one way only.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
