/*
 * Hosts exactly one tab item control inside its grid and exposes it as the active tab. The static
 * accessor reaches the active tab of the active main control.
 */
using System.Windows;
using System.Windows.Controls;


namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IETabControl.xaml
    /// </summary>
    public partial class IETabControl : UserControl
    {
        public readonly IEMainControl ParentControl;
        public readonly IETabItemControl iETabItemControl1;
        public IETabControl(IEMainControl parentCtrl)
        {
            // ParentControl must be assigned before the child is created, because the child's
            // constructor is passed ParentControl.ParentWindow.
            this.ParentControl = parentCtrl;
            // InitializeComponent creates myGrid, which the next lines add the tab item to.
            this.InitializeComponent();

            iETabItemControl1 = new IETabItemControl(this, ParentControl.ParentWindow);
            myGrid.Children.Add(iETabItemControl1);
        }
         

        public void UpdateFSI(IEFileSystemItem fsi)
        {
            iETabItemControl1.UpdateFSI(fsi);
        }

        public IETabItemControl ActiveTabItemControl { get { return iETabItemControl1; } }
        /// <summary>
        /// Depends on IEMainControl.ActiveMainControl having been set.
        /// </summary>
        public static IETabItemControl GlobalActiveTabItemControl { get { return IEMainControl.ActiveMainControl.iETabControl1.ActiveTabItemControl; } }
    }
}
