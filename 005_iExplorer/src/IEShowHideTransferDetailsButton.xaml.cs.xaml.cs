/*
 * Class with only an empty parameterless constructor; it holds no state.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace iExplorer
{
    class IEShowHideTransferDetailsButton
    {
        #region constructors
        public IEShowHideTransferDetailsButton()
        {
		}
		#endregion
	}
}
