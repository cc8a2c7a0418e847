using System;
using System.Globalization;
using System.IO;
using System.Windows;
using Humanizer;

namespace iExplorer.Utilities
{
	// The converters the windows name from the application's resources (App.xaml).

	/// <summary>
	/// True shows the element; false hides it but keeps its room.
	/// </summary>
	public class BooleanToVisibilityHiddenConverter : OneWayConverter
	{
		public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
			=> value is bool b && b ? Visibility.Visible : Visibility.Hidden;
	}

	/// <summary>
	/// Nothing collapses the element; anything shows it.
	/// </summary>
	public class NullToVisibilityConverter : OneWayConverter
	{
		public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
			=> value == null ? Visibility.Collapsed : Visibility.Visible;
	}

	/// <summary>
	/// True for a text that is not empty.
	/// </summary>
	public class StringToBoolConverter : OneWayConverter
	{
		public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
			=> !string.IsNullOrEmpty(value as string);
	}

	/// <summary>
	/// The kind of device a device image stands for, from the image's file name ("iPhone", "iPad",
	/// "iPod"); "Device" when the name tells none.
	/// </summary>
	public class StringToProductTypeNameConverter : OneWayConverter
	{
		public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			var name = Path.GetFileNameWithoutExtension(value as string ?? "").ToLowerInvariant();
			if (name.Contains("ipad")) return "iPad";
			if (name.Contains("ipod")) return "iPod";
			if (name.Contains("iphone")) return "iPhone";
			return "Device";
		}
	}

	/// <summary>
	/// A time span in words, e.g. "3 days"; "Never" without one.
	/// </summary>
	public class TimeSpanWordConverter : OneWayConverter
	{
		public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
			=> value is TimeSpan span ? span.Humanize() : "Never";
	}
}
