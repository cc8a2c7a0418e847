// Stand-in for MahApps.Metro's MetroWindow: a plain Window whose template (Themes/Generic.xaml)
// puts the right-hand window commands in a title bar and the flyouts over the content. Both are
// logical children of the window, so names and the data context reach into them.
using System.Collections;
using System.Windows;

namespace MahApps.Metro.Controls
{
    public class MetroWindow : Window
    {
        static MetroWindow()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MetroWindow), new FrameworkPropertyMetadata(typeof(MetroWindow)));
        }

        public static readonly DependencyProperty RightWindowCommandsProperty = DependencyProperty.Register(
            nameof(RightWindowCommands), typeof(WindowCommands), typeof(MetroWindow), new PropertyMetadata(null, OnLogicalChildChanged));

        public static readonly DependencyProperty FlyoutsProperty = DependencyProperty.Register(
            nameof(Flyouts), typeof(FlyoutsControl), typeof(MetroWindow), new PropertyMetadata(null, OnLogicalChildChanged));

        private static void OnLogicalChildChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var window = (MetroWindow)d;
            if (e.OldValue != null) window.RemoveLogicalChild(e.OldValue);
            if (e.NewValue != null) window.AddLogicalChild(e.NewValue);
        }

        protected override IEnumerator LogicalChildren
        {
            get
            {
                var children = new ArrayList();
                var inner = base.LogicalChildren;
                while (inner != null && inner.MoveNext()) children.Add(inner.Current);
                if (RightWindowCommands != null) children.Add(RightWindowCommands);
                if (Flyouts != null) children.Add(Flyouts);
                return children.GetEnumerator();
            }
        }

        public WindowCommands RightWindowCommands
        {
            get => (WindowCommands)GetValue(RightWindowCommandsProperty);
            set => SetValue(RightWindowCommandsProperty, value);
        }

        public FlyoutsControl Flyouts
        {
            get => (FlyoutsControl)GetValue(FlyoutsProperty);
            set => SetValue(FlyoutsProperty, value);
        }
    }

    /// <summary>The buttons and menus shown in a MetroWindow's title bar.</summary>
    public class WindowCommands : System.Windows.Controls.ItemsControl
    {
        static WindowCommands()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(WindowCommands), new FrameworkPropertyMetadata(typeof(WindowCommands)));
        }
    }
}
