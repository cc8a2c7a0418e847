// Stand-in for Odyssey's BreadcrumbBar: a bar that shows a path as a trail of crumbs, from its root
// item to the selected one. Each crumb is a BreadcrumbItem whose children are asked for with
// PopulateItems when it has none; its drop-down lists them. Path ("a\b\c", the crumbs' trace values)
// selects the crumb it names; a double click edits the path as text, turned through PathConversion.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Markup;

namespace Odyssey.Controls
{
    public class BreadcrumbItemEventArgs : RoutedEventArgs
    {
        public BreadcrumbItemEventArgs(BreadcrumbItem item, RoutedEvent routedEvent) : base(routedEvent)
        {
            Item = item;
        }

        public BreadcrumbItem Item { get; }
    }

    public delegate void BreadcrumbItemEventHandler(object sender, BreadcrumbItemEventArgs e);

    public class PathConversionEventArgs : RoutedEventArgs
    {
        public enum ConversionMode
        {
            DisplayToEdit,
            EditToDisplay
        }

        public PathConversionEventArgs(ConversionMode mode, string displayPath, string editPath, RoutedEvent routedEvent) : base(routedEvent)
        {
            Mode = mode;
            DisplayPath = displayPath;
            EditPath = editPath;
        }

        public ConversionMode Mode { get; }
        public string DisplayPath { get; set; }
        public string EditPath { get; set; }
    }

    public delegate void PathConversionEventHandler(object sender, PathConversionEventArgs e);

    [ContentProperty(nameof(Root))]
    public class BreadcrumbBar : Control
    {
        /// <summary>
        /// The separator is fixed here. Odyssey's bar has a SeparatorString property instead, with
        /// a backslash as its default.
        /// </summary>
        public const string Separator = "\\";

        static BreadcrumbBar()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(BreadcrumbBar), new FrameworkPropertyMetadata(typeof(BreadcrumbBar)));
        }

        public static readonly DependencyProperty RootProperty = DependencyProperty.Register(
            nameof(Root), typeof(object), typeof(BreadcrumbBar), new PropertyMetadata(null, (d, e) => ((BreadcrumbBar)d).OnRootChanged()));

        public static readonly DependencyProperty PathProperty = DependencyProperty.Register(
            nameof(Path), typeof(string), typeof(BreadcrumbBar), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                (d, e) => ((BreadcrumbBar)d).OnPathChanged((string)e.NewValue)));

        public static readonly DependencyProperty ProgressValueProperty = DependencyProperty.Register(
            nameof(ProgressValue), typeof(double), typeof(BreadcrumbBar), new PropertyMetadata(0.0));

        public static readonly DependencyProperty IsEditingProperty = DependencyProperty.Register(
            nameof(IsEditing), typeof(bool), typeof(BreadcrumbBar), new PropertyMetadata(false));

        public static readonly RoutedEvent PopulateItemsEvent = EventManager.RegisterRoutedEvent(
            nameof(PopulateItems), RoutingStrategy.Bubble, typeof(BreadcrumbItemEventHandler), typeof(BreadcrumbBar));

        public static readonly RoutedEvent BreadcrumbItemDropDownOpenedEvent = EventManager.RegisterRoutedEvent(
            nameof(BreadcrumbItemDropDownOpened), RoutingStrategy.Bubble, typeof(BreadcrumbItemEventHandler), typeof(BreadcrumbBar));

        public static readonly RoutedEvent SelectedBreadcrumbChangedEvent = EventManager.RegisterRoutedEvent(
            nameof(SelectedBreadcrumbChanged), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(BreadcrumbBar));

        public static readonly RoutedEvent PathConversionEvent = EventManager.RegisterRoutedEvent(
            nameof(PathConversion), RoutingStrategy.Bubble, typeof(PathConversionEventHandler), typeof(BreadcrumbBar));

        private BreadcrumbItem _rootItem;
        private BreadcrumbItem _selected;
        private bool _settingPath;
        private TextBox _editBox;

        /// <summary>The root crumb, or the data it shows.</summary>
        public object Root
        {
            get => GetValue(RootProperty);
            set => SetValue(RootProperty, value);
        }

        public BreadcrumbItem RootItem => _rootItem;

        /// <summary>The selected crumb's trace values from the root's, joined by Separator.</summary>
        public string Path
        {
            get => (string)GetValue(PathProperty);
            set => SetValue(PathProperty, value);
        }

        public double ProgressValue
        {
            get => (double)GetValue(ProgressValueProperty);
            set => SetValue(ProgressValueProperty, value);
        }

        public bool IsEditing
        {
            get => (bool)GetValue(IsEditingProperty);
            set => SetValue(IsEditingProperty, value);
        }

        /// <summary>Gives a crumb's trace value from its data; without it the crumb's header is its trace value.</summary>
        public BindingBase TraceBinding { get; set; }

        public BreadcrumbItem SelectedBreadcrumb => _selected;

        /// <summary>The crumbs from the root to the selected one, as the bar shows them.</summary>
        public ObservableCollection<BreadcrumbItem> Trail { get; } = new ObservableCollection<BreadcrumbItem>();

        public event BreadcrumbItemEventHandler PopulateItems
        {
            add => AddHandler(PopulateItemsEvent, value);
            remove => RemoveHandler(PopulateItemsEvent, value);
        }

        public event BreadcrumbItemEventHandler BreadcrumbItemDropDownOpened
        {
            add => AddHandler(BreadcrumbItemDropDownOpenedEvent, value);
            remove => RemoveHandler(BreadcrumbItemDropDownOpenedEvent, value);
        }

        public event RoutedEventHandler SelectedBreadcrumbChanged
        {
            add => AddHandler(SelectedBreadcrumbChangedEvent, value);
            remove => RemoveHandler(SelectedBreadcrumbChangedEvent, value);
        }

        public event PathConversionEventHandler PathConversion
        {
            add => AddHandler(PathConversionEvent, value);
            remove => RemoveHandler(PathConversionEvent, value);
        }

        private void OnRootChanged()
        {
            _rootItem = Root as BreadcrumbItem ?? (Root == null ? null : new BreadcrumbItem { Data = Root, Header = Root });
            if (_rootItem != null)
            {
                _rootItem.Owner = this;
                _rootItem.ParentBreadcrumbItem = null;
            }
            Select(_rootItem);
        }

        /// <summary>
        /// The trace values from the root to item. With asDisplayPath the path starts with "/" and is
        /// joined by "/"; otherwise it is joined by Separator, as Path is.
        /// </summary>
        public string DisplayPathFromBreadcrmbItem(BreadcrumbItem item, bool asDisplayPath)
        {
            var traces = new List<string>();
            for (var node = item; node != null; node = node.ParentBreadcrumbItem)
                traces.Insert(0, node.TraceValue);
            return asDisplayPath ? "/" + string.Join("/", traces) : string.Join(Separator, traces);
        }

        /// <summary>Asks for a crumb's children when it has none.</summary>
        internal void EnsureItems(BreadcrumbItem item)
        {
            if (item.Items.Count == 0)
                RaiseEvent(new BreadcrumbItemEventArgs(item, PopulateItemsEvent));
        }

        internal void OnDropDownOpened(BreadcrumbItem item)
        {
            EnsureItems(item);
            RaiseEvent(new BreadcrumbItemEventArgs(item, BreadcrumbItemDropDownOpenedEvent));
            item.RefreshChildTraces();
        }

        internal void Select(BreadcrumbItem item)
        {
            Trail.Clear();
            for (var node = item; node != null; node = node.ParentBreadcrumbItem) Trail.Insert(0, node);
            if (item != null)
            {
                _settingPath = true;
                Path = DisplayPathFromBreadcrmbItem(item, false);
                _settingPath = false;
            }
            if (!Equals(_selected, item))
            {
                _selected = item;
                RaiseEvent(new RoutedEventArgs(SelectedBreadcrumbChangedEvent, this));
            }
        }

        /// <summary>Walks from the root through the crumbs the path names, asking for children on the way, and selects the last found.</summary>
        private void OnPathChanged(string path)
        {
            if (_settingPath || _rootItem == null) return;
            var parts = (path ?? "").Split(new[] { Separator }, StringSplitOptions.RemoveEmptyEntries).ToList();
            if (parts.Count > 0 && string.Equals(parts[0], _rootItem.TraceValue, StringComparison.OrdinalIgnoreCase))
                parts.RemoveAt(0);
            BreadcrumbItem node = _rootItem;
            foreach (string part in parts)
            {
                EnsureItems(node);
                var next = node.ChildItems().FirstOrDefault(c => string.Equals(c.TraceValue, part, StringComparison.OrdinalIgnoreCase));
                if (next == null) break;
                node = next;
            }
            Select(node);
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if (_editBox != null) _editBox.KeyDown -= EditBox_KeyDown;
            _editBox = GetTemplateChild("PART_EditBox") as TextBox;
            if (_editBox != null) _editBox.KeyDown += EditBox_KeyDown;
        }

        protected override void OnMouseDoubleClick(MouseButtonEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            if (_editBox == null || IsEditing) return;
            var args = new PathConversionEventArgs(PathConversionEventArgs.ConversionMode.DisplayToEdit, Path, Path, PathConversionEvent);
            RaiseEvent(args);
            _editBox.Text = args.EditPath;
            IsEditing = true;
            _editBox.Focus();
            _editBox.SelectAll();
        }

        private void EditBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                var args = new PathConversionEventArgs(PathConversionEventArgs.ConversionMode.EditToDisplay, _editBox.Text, _editBox.Text, PathConversionEvent);
                RaiseEvent(args);
                IsEditing = false;
                Path = args.DisplayPath;
                e.Handled = true;
            }
            else if (e.Key == Key.Escape)
            {
                IsEditing = false;
                e.Handled = true;
            }
        }
    }
}
