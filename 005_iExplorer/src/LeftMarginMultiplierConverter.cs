/*
 * Turns a TreeViewItem's nesting depth into a left margin for its row, counting depth by walking
 * visual parents up to the TreeView.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using iExplorer.Utilities;

namespace iExplorer
{
    public class LeftMarginMultiplierConverter : IValueConverter
	{
		public double Length { get; set; }

		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Anything other than a TreeViewItem gets a zero margin.
			var item = value as TreeViewItem;

			if (item == null)
				return new Thickness(0);

            var thickness = Length * item.GetDepth();

		    if (thickness == Length)
                thickness = 6; // 6 is the default thickness in MaterialTreeView
            else
            {
                // Deeper rows get Length × depth − 5, e.g. Length 19 at depth 2 gives 38 − 5 = 33.
                thickness -= 11;
                thickness += 6;
            }

             return new Thickness(thickness, 0, 0, 0);
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotImplementedException();
		}
	}

    public static class TreeViewItemExtensions
    {
        public static int GetDepth(this TreeViewItem item)
        {
            DependencyObject current = item;
            int depth = 0;
            // The item itself counts, so a top-level item has depth 1; with no TreeView above it,
            // depth is 0.
            for (; current != null; current = VisualTreeHelper.GetParent(current))
            {
                if (current is TreeView)
                    return depth;

                if (current is TreeViewItem)
                    ++depth;
            }

            return 0;
        }
    }
}
