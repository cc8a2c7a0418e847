using System.Windows.Controls;

namespace iExplorer
{
    /// <summary>
    /// This User Control is the base class for display UserControls in the IEMainWindow's CenterViewArea (a ContentControl)
    /// (the older views' part; their tab is the shared ParentTabItemControl).
    /// </summary>
    public partial class IECenterViewAreaUserControl : UserControl
    {
        public IECenterViewAreaUserControl(IETabItemControl tic) : this()
        {
        }

        public virtual void FilterTextChanged(string filterTxt)
        {
        }

        /// <summary>
        /// The tab and the parsers' refresh hand the item on in this older form; the newer views
        /// read it through CurrentParentFSI, so it is handed on anew (also the same item, whose
        /// data may have loaded since the view appeared).
        /// </summary>
        public virtual void SetCurrentParentFSI(IEFileSystemItem fsi)
        {
            CurrentParentFSI = null;
            CurrentParentFSI = fsi;
        }

        public delegate void SetLoadingMessageDelegate(string message);
        public delegate void LoadingCompleteDelegate(bool success);

        /// <summary>
        /// Loads what the view shows for the item; reports its progress and end through the delegates.
        /// </summary>
        public virtual void StartLoading(IEFileSystemItem fsi, SetLoadingMessageDelegate messageDelegate, LoadingCompleteDelegate completionDelegate)
        {
            SetCurrentParentFSI(fsi);
            completionDelegate?.Invoke(true);
        }

        public virtual bool NeedsProgressOverlay { get { return false; } }
        public virtual string ProgressOverlayText { get { return "Please wait..."; } }

        public virtual void RefreshWithFSI(IEFileSystemItem fsi)
        {
            this.SetCurrentParentFSI(fsi);
        }
    }
}
