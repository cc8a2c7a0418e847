// Stand-in for Odyssey's BreadcrumbItem: one crumb of a BreadcrumbBar. Its Items are the data of its
// children (or crumbs); each child gets a crumb of its own, made once. Its header button selects it,
// its drop-down lists its children's trace values and selects the one picked.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Odyssey.Controls
{
    public class BreadcrumbItem : HeaderedItemsControl
    {
        static BreadcrumbItem()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(BreadcrumbItem), new FrameworkPropertyMetadata(typeof(BreadcrumbItem)));
        }

        public static readonly DependencyProperty IsDropDownOpenProperty = DependencyProperty.Register(
            nameof(IsDropDownOpen), typeof(bool), typeof(BreadcrumbItem), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                (d, e) => { var item = (BreadcrumbItem)d; if ((bool)e.NewValue) item.BreadcrumbBar?.OnDropDownOpened(item); }));

        private readonly Dictionary<object, BreadcrumbItem> _containers = new Dictionary<object, BreadcrumbItem>();
        private object _data;
        private Button _headerButton;
        private ListBox _childList;

        /// <summary>The data this crumb shows; the crumb itself for one declared as a crumb.</summary>
        public object Data
        {
            get => _data ?? this;
            set => _data = value;
        }

        public bool IsDropDownOpen
        {
            get => (bool)GetValue(IsDropDownOpenProperty);
            set => SetValue(IsDropDownOpenProperty, value);
        }

        internal BreadcrumbBar Owner { get; set; }
        public BreadcrumbItem ParentBreadcrumbItem { get; internal set; }

        public BreadcrumbBar BreadcrumbBar => Owner ?? ParentBreadcrumbItem?.BreadcrumbBar;

        /// <summary>The bar's trace binding read on the data; the header's text for a declared crumb or without a binding.</summary>
        public string TraceValue
        {
            get
            {
                var binding = BreadcrumbBar?.TraceBinding as Binding;
                if (Data == this || binding == null)
                    return (Header ?? _data)?.ToString() ?? "";
                var probe = new TraceProbe();
                BindingOperations.SetBinding(probe, TraceProbe.ValueProperty, new Binding
                {
                    Path = binding.Path,
                    Converter = binding.Converter,
                    ConverterParameter = binding.ConverterParameter,
                    Source = Data,
                    Mode = BindingMode.OneTime
                });
                return probe.Value?.ToString() ?? "";
            }
        }

        /// <summary>The trace values of the children, as the drop-down lists them.</summary>
        public ObservableCollection<string> ChildTraces { get; } = new ObservableCollection<string>();

        /// <summary>The crumbs of the children, in the order of Items.</summary>
        public IEnumerable<BreadcrumbItem> ChildItems()
        {
            var live = new HashSet<object>();
            foreach (object child in Items.Cast<object>().ToList())
            {
                live.Add(child);
                if (!_containers.TryGetValue(child, out var crumb))
                {
                    crumb = child as BreadcrumbItem ?? new BreadcrumbItem { Data = child, Header = child };
                    _containers[child] = crumb;
                }
                crumb.ParentBreadcrumbItem = this;
                yield return crumb;
            }
        }

        internal void RefreshChildTraces()
        {
            ChildTraces.Clear();
            foreach (var crumb in ChildItems()) ChildTraces.Add(crumb.TraceValue);
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if (_headerButton != null) _headerButton.Click -= HeaderButton_Click;
            if (_childList != null) _childList.SelectionChanged -= ChildList_SelectionChanged;
            _headerButton = GetTemplateChild("PART_Header") as Button;
            _childList = GetTemplateChild("PART_Children") as ListBox;
            if (_headerButton != null) _headerButton.Click += HeaderButton_Click;
            if (_childList != null) _childList.SelectionChanged += ChildList_SelectionChanged;
        }

        private void HeaderButton_Click(object sender, RoutedEventArgs e)
        {
            BreadcrumbBar?.Select(this);
        }

        private void ChildList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            int index = _childList.SelectedIndex;
            if (index < 0) return;
            var picked = ChildItems().ElementAtOrDefault(index);
            _childList.SelectedIndex = -1;
            IsDropDownOpen = false;
            if (picked != null) BreadcrumbBar?.Select(picked);
        }

        private class TraceProbe : DependencyObject
        {
            public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
                "Value", typeof(object), typeof(TraceProbe), new PropertyMetadata(null));

            public object Value => GetValue(ValueProperty);
        }
    }
}
