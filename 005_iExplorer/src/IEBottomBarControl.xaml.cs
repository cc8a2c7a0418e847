/*
 * Backs a WPF user control whose layout is loaded from XAML by InitializeComponent. It implements
 * INotifyPropertyChanged so that bindings can be told by name when a property changes.
 */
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
        /// Does nothing when no handler is attached, and subclasses may override it.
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
