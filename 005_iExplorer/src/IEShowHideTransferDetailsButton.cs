/*
 * Declares a class whose only member is an empty constructor.
 */
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
    class IEShowHideTransferDetailsButton
    {
        public IEShowHideTransferDetailsButton()
        {
        }
    }
}
