using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Controls.Primitives;
using System.Windows;

namespace iExplorer
{
    /// <summary>
    /// Toggle button that opens its DropDown menu below itself; its checked state follows the
    /// menu's IsOpen, so it stays pressed only while the menu is open.
    /// </summary>
    class MPDropDownButton : ToggleButton
    {
        public MPDropDownButton()
        {
            // Binding on this button's own DropDown.IsOpen keeps IsChecked in step when the menu
            // closes by a click elsewhere.
            Binding binding = new Binding("DropDown.IsOpen");
            binding.Source = this;
            this.SetBinding(ToggleButton.IsCheckedProperty, binding);
        }

        public ContextMenu DropDown
        {
            get { return (ContextMenu)GetValue(DropDownProperty); }
            set { SetValue(DropDownProperty, value); }
        }

        public static readonly DependencyProperty DropDownProperty =
            DependencyProperty.Register("DropDown", typeof(ContextMenu), typeof(MPDropDownButton), new UIPropertyMetadata(null));

        /// <summary>
        /// Replaces the toggle behaviour: a click only opens the menu, and IsChecked changes
        /// through the binding. With no DropDown (or ContextMenu) set, a click does nothing.
        /// </summary>
        protected override void OnClick()
        {
            // The views give the button its menu as its ContextMenu.
            if (DropDown == null) DropDown = ContextMenu;
            if (DropDown != null)
            {
                DropDown.PlacementTarget = this;
                DropDown.Placement = PlacementMode.Bottom;
                DropDown.IsOpen = true;
            }
        }
    }
}
