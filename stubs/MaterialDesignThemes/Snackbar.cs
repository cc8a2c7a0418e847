// Stand-in for MaterialDesignThemes' Snackbar, SnackbarMessage and SnackbarMessageQueue: a bar that
// shows one message at a time while IsActive is true (Themes/Generic.xaml); its queue shows the
// enqueued messages one after another, each for MessageDuration. Each snackbar starts with a queue
// of its own.
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;
using System.Windows.Threading;

namespace MaterialDesignThemes.Wpf
{
    [ContentProperty(nameof(Message))]
    public class Snackbar : Control
    {
        static Snackbar()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(Snackbar), new FrameworkPropertyMetadata(typeof(Snackbar)));
        }

        public Snackbar()
        {
            // This stub gives each snackbar a queue of its own when it is built. In
            // MaterialDesignThemes, MessageQueue starts null, and a queue has to be set before
            // Enqueue can reach the snackbar.
            MessageQueue = new SnackbarMessageQueue();
        }

        public static readonly DependencyProperty MessageProperty = DependencyProperty.Register(
            nameof(Message), typeof(SnackbarMessage), typeof(Snackbar), new PropertyMetadata(null));

        public static readonly DependencyProperty IsActiveProperty = DependencyProperty.Register(
            nameof(IsActive), typeof(bool), typeof(Snackbar), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        public static readonly DependencyProperty MessageQueueProperty = DependencyProperty.Register(
            nameof(MessageQueue), typeof(SnackbarMessageQueue), typeof(Snackbar),
            new PropertyMetadata(null, (d, e) =>
            {
                (e.OldValue as SnackbarMessageQueue)?.Detach((Snackbar)d);
                (e.NewValue as SnackbarMessageQueue)?.Attach((Snackbar)d);
            }));

        public SnackbarMessage Message
        {
            get => (SnackbarMessage)GetValue(MessageProperty);
            set => SetValue(MessageProperty, value);
        }

        public bool IsActive
        {
            get => (bool)GetValue(IsActiveProperty);
            set => SetValue(IsActiveProperty, value);
        }

        public SnackbarMessageQueue MessageQueue
        {
            get => (SnackbarMessageQueue)GetValue(MessageQueueProperty);
            set => SetValue(MessageQueueProperty, value);
        }
    }

    /// <summary>The message's content with an optional action button that raises ActionClick.</summary>
    public class SnackbarMessage : ContentControl
    {
        static SnackbarMessage()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SnackbarMessage), new FrameworkPropertyMetadata(typeof(SnackbarMessage)));
        }

        public static readonly DependencyProperty ActionContentProperty = DependencyProperty.Register(
            nameof(ActionContent), typeof(object), typeof(SnackbarMessage), new PropertyMetadata(null));

        public static readonly RoutedEvent ActionClickEvent = EventManager.RegisterRoutedEvent(
            nameof(ActionClick), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SnackbarMessage));

        public object ActionContent
        {
            get => GetValue(ActionContentProperty);
            set => SetValue(ActionContentProperty, value);
        }

        public event RoutedEventHandler ActionClick
        {
            add => AddHandler(ActionClickEvent, value);
            remove => RemoveHandler(ActionClickEvent, value);
        }

        private ButtonBase _actionButton;

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if (_actionButton != null) _actionButton.Click -= ActionButton_Click;
            _actionButton = GetTemplateChild("PART_ActionButton") as ButtonBase;
            if (_actionButton != null) _actionButton.Click += ActionButton_Click;
        }

        private void ActionButton_Click(object sender, RoutedEventArgs e)
        {
            RaiseEvent(new RoutedEventArgs(ActionClickEvent, this));
        }
    }

    public class SnackbarMessageQueue
    {
        private readonly object _lock = new object();
        private readonly Queue<object> _pending = new Queue<object>();
        private readonly List<Snackbar> _snackbars = new List<Snackbar>();
        private object _showing;
        private bool _isShowing;

        public TimeSpan MessageDuration { get; set; } = TimeSpan.FromSeconds(3);

        internal void Attach(Snackbar snackbar)
        {
            lock (_lock) _snackbars.Add(snackbar);
            ShowNext();
        }

        internal void Detach(Snackbar snackbar)
        {
            lock (_lock) _snackbars.Remove(snackbar);
        }

        /// <summary>
        /// Queues content to show. Unless neverConsiderToBeDuplicate, content equal to the one showing
        /// or to one waiting is dropped.
        /// </summary>
        public void Enqueue(object content, bool neverConsiderToBeDuplicate)
        {
            lock (_lock)
            {
                if (!neverConsiderToBeDuplicate && (_isShowing && Equals(_showing, content) || _pending.Contains(content)))
                    return;
                _pending.Enqueue(content);
            }
            ShowNext();
        }

        private void ShowNext()
        {
            Snackbar snackbar;
            object content;
            lock (_lock)
            {
                if (_isShowing || _pending.Count == 0 || _snackbars.Count == 0) return;
                snackbar = _snackbars[0];
                content = _pending.Dequeue();
                _showing = content;
                _isShowing = true;
            }
            snackbar.Dispatcher.BeginInvoke((Action)(() =>
            {
                snackbar.Message = new SnackbarMessage { Content = content };
                snackbar.IsActive = true;
                // In this stub the message's time runs out even while the mouse is over the
                // snackbar. MaterialDesignThemes' queue pauses the duration while the mouse is
                // over the snackbar.
                var timer = new DispatcherTimer(DispatcherPriority.Normal, snackbar.Dispatcher) { Interval = MessageDuration };
                timer.Tick += (s, e) =>
                {
                    timer.Stop();
                    snackbar.IsActive = false;
                    lock (_lock) { _isShowing = false; _showing = null; }
                    ShowNext();
                };
                timer.Start();
            }));
        }
    }
}
