/*
 * Base classes for WPF value converters used in one direction only: subclasses supply Convert,
 * while ConvertBack throws NotImplementedException, so they suit one-way bindings.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace iExplorer.Utilities
{
    public abstract class OneWayConverter : IValueConverter
    {
        public abstract object Convert(object value, Type targetType, object parameter, CultureInfo culture);

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// Same pattern for multi-value bindings.
    /// </summary>
    public abstract class OneWayMultiConverter : IMultiValueConverter
    {
        public abstract object Convert(object[] values, Type targetType, object parameter, CultureInfo culture);

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

}
