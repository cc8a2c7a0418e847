/*
 * Lets the user pick a tab's view mode, either by dragging a slider or by clicking one of five
 * preset buttons. Each button sets the slider to its position. The slider's ValueChanged handler
 * is the one place that maps a position to a view mode and passes it to the owning tab control. A
 * button click or the end of a slider drag then asks the tab to close the popup that holds this
 * control.
 */
using System.Windows;
using System.Windows.Controls;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for ChangeViewTypeControl.xaml
    /// </summary>
    internal partial class ChangeViewTypeControl : UserControl
    {
        /// <summary>
        /// Tab that receives view changes; it stays null when the parameterless constructor is
        /// used, which the ValueChanged handler checks for.
        /// </summary>
        IETabItemControl tabItemControl;

        public ChangeViewTypeControl() : base()
        {
            InitializeComponent();
        }

        public ChangeViewTypeControl(IETabItemControl tabItem) : base()
        {
            InitializeComponent();            
            // Assigned after InitializeComponent, so a ValueChanged raised while the markup loads
            // sees a null field and changes no view.
            tabItemControl = tabItem;            
        }
        
        /// <summary>
        /// Slider positions: numbering starts at 1, so Tiles is 1, Details 2, SmallIcons 3,
        /// MediumIcons 4 and LargeIcons 5.
        /// </summary>
        private enum viewTypeSliderValues
        {
            Tiles = 1,
            Details,
            SmallIcons,
            MediumIcons,
            LargeIcons
        }

        #region Preset View button methods

        private void btn_LargeIcons_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Setting the value raises ValueChanged only when it differs from the current one, and
            // that handler applies the view; focus then moves to the slider before the popup
            // closes.
            sli_View.Value = (int)viewTypeSliderValues.LargeIcons;
            sli_View.Focus();
            tabItemControl.CloseViewTypePopup();
        }

        private void btn_MediumIcons_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            sli_View.Value = (int)viewTypeSliderValues.MediumIcons;
            sli_View.Focus();
            tabItemControl.CloseViewTypePopup();
        }

        private void btn_SmallIcons_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            sli_View.Value = (int)viewTypeSliderValues.SmallIcons;
            sli_View.Focus();
            tabItemControl.CloseViewTypePopup();
        }

        private void btn_Details_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            sli_View.Value = (int)viewTypeSliderValues.Details;
            sli_View.Focus();
            tabItemControl.CloseViewTypePopup();
        }

        private void btn_Tiles_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            sli_View.Value = (int)viewTypeSliderValues.Tiles;
            sli_View.Focus();
            tabItemControl.CloseViewTypePopup();
        }

        #endregion

        #region Slider View methods

        private void sli_View_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            if (tabItemControl != null)
            {
                // The double value is truncated, so 4.6 maps to 4, MediumIcons; a value outside 1
                // to 5 falls to default and leaves the view as it was.
                switch ((int)sli_View.Value)
                {
                    case (int)viewTypeSliderValues.Tiles:
                        tabItemControl.ChangeViewType(MPUtilities.IEExplorerViewMode.Tiles);
                        break;

                    case (int)viewTypeSliderValues.Details:
                        tabItemControl.ChangeViewType(MPUtilities.IEExplorerViewMode.Details);
                        break;

                    case (int)viewTypeSliderValues.SmallIcons:
                        tabItemControl.ChangeViewType(MPUtilities.IEExplorerViewMode.SmallIcons);
                        break;

                    case (int)viewTypeSliderValues.MediumIcons:
                        tabItemControl.ChangeViewType(MPUtilities.IEExplorerViewMode.MediumIcons);
                        break;

                    case (int)viewTypeSliderValues.LargeIcons:
                        tabItemControl.ChangeViewType(MPUtilities.IEExplorerViewMode.LargeIcons);
                        break;

                    default:
                        break;
                }
            }
        }

        private void sli_View_DragCompleted(object sender, System.Windows.Controls.Primitives.DragCompletedEventArgs e)
        {
            tabItemControl.CloseViewTypePopup();
        }

        #endregion
    }
}
