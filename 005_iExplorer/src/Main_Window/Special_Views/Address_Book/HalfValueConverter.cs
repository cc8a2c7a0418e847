/*
 * Converts two bound numbers into the Point at half of each. For example, 100 and 50 give (50,
 * 25). If the In check finds DependencyProperty.UnsetValue among the inputs, it returns the
 * origin. Converting back is not supported.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace iExplorer.Main_Window.Special_Views.Address_Book
{
  public class HalfValueConverter : IMultiValueConverter
  {
    public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      if (DependencyProperty.UnsetValue.In(values))
      {
        return new Point();
      }
      return new Point((double)(values[0] ?? 0d) / 2, (double)(values[1] ?? 0d) / 2);
    }

    public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotSupportedException();
    }
  }
}
