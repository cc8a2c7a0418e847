using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace iExplorer
{
    /// <summary>
    /// Gives a TreeViewItem a left margin that cancels its nesting indent, so rows reach the left
    /// edge.
    /// </summary>
    internal class LeftMarginMultiplierConverter : IValueConverter
    {
        public double Length { get; set; }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            var item = value as TreeViewItem;
            if (item == null)
            {
                return new Thickness(0);
            }

            // In order to make the TreeViewItems appear to go all the way to the left, we must first find out
            // how deep our item is:
            double s = Length * item.GetDepth();

            // For whatever reason, the item style also needs to be adjusted
            // We're just going to brute-force hack our way around the styling bugs and non-standard alignment of the TreeViewItem
            if (s == Length)
            {
                // Root items
                s = 6;
            }
            else
            {
                // All other items
                s -= 11;
                s += 6;

                // The above values are a complete hack since TreeViewItems don't line up with nested depths
            }

            // Then, we need to inset the object's left margin by the appropriate amount
            // The depth multiplier allows us to stay consistent with nested TreeViewItems
            return new Thickness(s, 0, 0, 0);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    public static class TreeViewItemExtensions
    {
        /// <summary>
        /// Counts the TreeViewItems between the item and its TreeView, including the item itself,
        /// so a root item is 1. It returns 0 if no TreeView is found above it.
        /// </summary>
        public static int GetDepth(this TreeViewItem item)
        {
            // This function manually traverses up the UI logical tree to determine how many TreeViewItems deep
            // we are nested - so we can correctly inset ourselves

            DependencyObject parent = item;
            int depth = 0;

            while (parent != null)
            {
                if (parent is TreeView)
                {
                    return depth;
                }

                if (parent is TreeViewItem)
                {
                    depth++;
                }

                parent = VisualTreeHelper.GetParent(parent);
            }

            return 0;
        }
    }
}
