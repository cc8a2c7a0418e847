using System.Windows.Controls;

namespace iExplorer
{
    /// <summary>
    /// This User Control is the base class for display UserControls in the IEMainWindow's CenterViewArea (a ContentControl)
    /// </summary>
    internal class IECenterViewAreaUserControl : UserControl
    {
        public readonly IETabItemControl ParentTabItemControl;

        public IECenterViewAreaUserControl()
        {
            ParentTabItemControl = null;
        }

        public IECenterViewAreaUserControl(IETabItemControl tic)
        {
            this.ParentTabItemControl = tic;
        }

        public virtual void FilterTextChanged(string filterTxt)
        {
        }

        public virtual void SetCurrentParentFSI(IEFileSystemItem fsi)
        {
        }

        public virtual bool NeedsProgressOverlay { get { return false; } }
        public virtual string ProgressOverlayText { get { return "Please wait..."; } }

        public virtual void RefreshWithFSI(IEFileSystemItem fsi)
        {
            this.SetCurrentParentFSI(fsi);
        }
    }
}
