using System.Windows;
using System.Windows.Input;

using System.Windows.Controls;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// List view whose items keep an existing multi-item selection on mouse down and apply the
    /// click on mouse up, so a selected group can be dragged as a whole.
    /// </summary>
    class MultiSelectListView : ListView
    {
        /// <summary>
        /// Overrides the default container of a listviewitem.
        /// </summary>
        /// <returns>new <see cref="MultiSelectListViewItem"/></returns>
        protected override DependencyObject GetContainerForItemOverride()
        {
            return new MultiSelectListViewItem(this);
        }

        public MultiSelectListView()
        {
            // Extended mode keeps Shift and Ctrl range and toggle selection working, since the
            // item class only changes when a plain click takes effect.
            this.SelectionMode = SelectionMode.Extended;
        }
    }

    /// <summary>
    /// A listviewitem that handles multiselect a little differently. 
    /// Normally clicking with no modifier key will clear all, and only
    /// show that item as selected. This Extended version, however, will
    /// keep the items selected, if it was already selected, until you
    /// hit MouseUp. This allows you to drag a group of selected items
    /// and still keep the selections.
    /// </summary>
    class MultiSelectListViewItem : ListViewItem
    {
        readonly MultiSelectListView m_parent;

        public MultiSelectListViewItem(MultiSelectListView parent)
        {
            m_parent = parent;
        }

        /// <summary>
        /// Left empty so that passing over items with the button held does not run the base
        /// selection handling, which would change the group being dragged.
        /// </summary>
        protected override void OnMouseEnter(MouseEventArgs e)
        {
        }

        /// <summary>
        /// Intercepts the left mouse button down action and skips the base
        /// OnMouseLeftButtonDown handler.
        /// </summary>
        /// <param name="e">The <see cref="T:System.Windows.Input.MouseButtonEventArgs"/> that contains the event data.</param>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
        }

        /// <summary>
        /// Intercepts the left mouse button up action.
        /// The base method was skipped before, so this is to restore 
        /// mouse action to official expected processing.
        /// </summary>
        /// <param name="e">The <see cref="T:System.Windows.Input.MouseButtonEventArgs"/> that contains the event data.</param>
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            // The deferred button-down handling runs here, on release, so a press followed by a
            // drag leaves the selection as it was.
            base.OnMouseLeftButtonDown(e);
        }
    }
}
