/*
 * Pairs a label with a value for preview binding. The right side is typed as object so it can hold
 * either a string or a Hyperlink, depending on which constructor was used.
 */
using System.Windows.Documents;

namespace iExplorer
{
    public class IEPreviewDetailsBindingItem
    {
        public IEPreviewDetailsBindingItem(string itemName, string itemValue)
        {
            LeftSide = itemName;
            RightSide = itemValue;
        }

        public object LeftSide { get; set; }
        public object RightSide { get; set; }

        public IEPreviewDetailsBindingItem(string itemName, Hyperlink itemValue)
        {
            LeftSide = itemName;
            RightSide = itemValue;
        }

    }
}
