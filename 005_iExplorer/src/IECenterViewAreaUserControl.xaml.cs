/*
 * Base class for the center-area views. It tracks the item being shown (CurrentParentFSI), the
 * search text and an ItemFilter, and raises INotifyPropertyChanged notices. The constructor
 * subscribes to the static FileSystemItem events and to the shared MainTabControl, then registers
 * itself as the tab control's active center control. A new active item clears the search text and
 * points the filter at the new item's children. SearchBoxText changes on the tab control flow into
 * FilterText, whose setter starts the filter. Subclasses override the virtual hooks to replace
 * either path.
 */
using System.ComponentModel;
using System.Windows.Controls;
using MahApps.Metro.IconPacks;
using iExplorer.Lib;

namespace iExplorer
{
    public partial class IECenterViewAreaUserControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Both parent properties read shared static instances on every access rather than storing
        /// a reference.
        /// </summary>
        public IEMainWindow ParentWindow => IEMainWindow.ActiveWindow;
        public MainTabControl ParentTabItemControl => MainTabControl.SharedInstance;

        public virtual string SearchBoxPlaceholderText => null;
        public virtual bool SearchEnabled => false;

        private FileSystemItem _currentParentFSI;
        public virtual FileSystemItem CurrentParentFSI
        {
            get => _currentParentFSI;
            set
            {
                if (Equals(_currentParentFSI, value))
                    return;

                _currentParentFSI = value;
                OnCurrentParentFSIChanged();

                OnPropertyChanged(nameof(CurrentParentFSI));
            }
        }
        public virtual void OnCurrentParentFSIChanged()
        {
        }

        private void CurrentParentFSI_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(CurrentParentFSI.Children))
                Filter.Items = CurrentParentFSI?.Children;
        }

        private string _filterText;
        public virtual string FilterText
        {
            get => _filterText;
            set
            {
                if (string.Equals(_filterText, value))
                    return;

                _filterText = value;
                // The icon is re-announced before filtering so the button switches between search
                // and clear as soon as the text goes from empty to non-empty.
                OnPropertyChanged(nameof(SearchBoxButtonIcon));
                OnFilterTextChanged();

                OnPropertyChanged(nameof(FilterText));
            }
        }
        public virtual void OnFilterTextChanged()
        {
            Filter?.StartFilter();
        }

        /// <summary>
        /// Null or "" gives the search icon. Any other text, including "  ", gives the clear icon,
        /// even though FilterIsUnfiltered treats whitespace as unfiltered.
        /// </summary>
        public virtual PackIconFontAwesomeKind SearchBoxButtonIcon => string.IsNullOrEmpty(FilterText) ? PackIconFontAwesomeKind.SearchSolid : PackIconFontAwesomeKind.TimesCircleSolid;

        public event PropertyChangedEventHandler PropertyChanged;
        public void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string name = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        private ItemFilter _filter;
        public ItemFilter Filter
        {
            get => _filter;
            set
            {
                if (Equals(_filter, value))
                    return;

                _filter = value;
                OnPropertyChanged(nameof(Filter));
            }
        }

        /// <summary>
        /// Setting the virtual CurrentParentFSI here dispatches to subclass overrides before the
        /// subclass constructor bodies run, so their named XAML elements are still null at that
        /// point.
        /// </summary>
        public IECenterViewAreaUserControl()
        {
            FileSystemItem.ActiveFSIChildrenChanged += FileSystemItem_ActiveFSIChildrenChanged;
            FileSystemItem.ActiveFSIChanged += FileSystemItem_ActiveFSIChanged;

            CurrentParentFSI = FileSystemItem.ActiveFSI;

            if (ParentTabItemControl != null)
            {
                ParentTabItemControl.PropertyChanged += ParentTabItemControl_PropertyChanged;
                // Each newly built control replaces the previous one as the tab control's active
                // center control.
                ParentTabItemControl.ActiveCenterAreaControl = this;
            }
        }

        protected virtual void FileSystemItem_ActiveFSIChanged(object sender, System.EventArgs e)
        {
            // The sender is taken as the new active item; clearing FilterText resets the search on
            // every navigation.
            CurrentParentFSI = sender as FileSystemItem;
            FilterText = null;

            if (Filter != null)
                Filter.Items = (sender as FileSystemItem)?.Children;
        }
        protected virtual void FileSystemItem_ActiveFSIChildrenChanged(object sender, System.EventArgs e)
        {
            if (Filter != null)
                Filter.Items = (sender as FileSystemItem)?.Children;
        }
        private void ParentTabItemControl_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(MainTabControl.ActiveFSI):
                    // Reads the static FileSystemItem.ActiveFSI, not the tab control's own
                    // property.
                    CurrentParentFSI = FileSystemItem.ActiveFSI;
                    break;
                case nameof(MainTabControl.SearchBoxText):
                    FilterText = ParentTabItemControl.SearchBoxText;
                    break;
            }
        }

        /// <summary>
        /// Items that are not FileSystemItems fail; the == true test turns a null result into
        /// false.
        /// </summary>
        public virtual bool ItemPassesFilter(object item) => (item as FileSystemItem)?.MatchesFilterText(FilterText) == true;
        public virtual bool FilterIsUnfiltered() => string.IsNullOrWhiteSpace(FilterText);
        /// <summary>
        /// The delegate binds the virtual method, so calls through it reach a subclass override of
        /// FilterIsUnfiltered.
        /// </summary>
        public virtual IsUnfitlerDelegate FilterIsUnfilteredDel => FilterIsUnfiltered;
    }
}
