using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Tasks;
using MahApps.Metro.IconPacks;

namespace iExplorer
{   
    public partial class IEBottomBarControl : System.Windows.Controls.UserControl, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public IEBottomBarControl()
        {
            this.InitializeComponent();
        }
        
        /// <summary>
        /// Whether a running action queue (IEAction) has asked for a cancel button; the media view
        /// shows its own cancel button, this bar shows none.
        /// </summary>
        public static bool CancelButtonIsVisible { get; private set; }

        public static void SetCancelButtonIsVisible(bool isVisible) => CancelButtonIsVisible = isVisible;

        /// <summary>
        /// Raises PropertyChanged for bindings on this control; does nothing when no one is
        /// subscribed.
        /// </summary>
        public virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

    }
}
