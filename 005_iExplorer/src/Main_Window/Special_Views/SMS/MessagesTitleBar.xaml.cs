/*
 * Title bar for a message chat view, holding a date range filter and export menu entries. Two
 * dependency properties hold the oldest and newest message days. Whenever either one changes, or
 * the data context changes, the filter start and end are reset to match them, so the filter covers
 * the whole span of messages. Each calendar button resets one end of the range in the same way.
 * Export clicks are forwarded to the parent SMS control held in ParentControl, which must be set
 * before any export entry is used.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.SMS;

#endregion

namespace iExplorer.Main_Window.Special_Views.SMS{
    public partial class MessagesTitleBar : UserControl, INotifyPropertyChanged{

        public MessagesTitleBar(){
            this.InitializeComponent();
            this.DataContextChanged += MessagesTitleBar_DataContextChanged;
            // SelectedChat is set once, from the data context at construction. The
            // DataContextChanged handler only resets the date filter and does not update it.
            this.SelectedChat = this.DataContext as Chat;
        }

        public static readonly DependencyProperty OldestMessageDayProperty =
            DependencyProperty.Register("OldestMessageDay", typeof(DateTime?), typeof(MessagesTitleBar));

        public static readonly DependencyProperty NewestMessageDayProperty =
            DependencyProperty.Register("NewestMessageDay", typeof(DateTime?), typeof(MessagesTitleBar));

        public static readonly DependencyProperty ParentControlProperty =
            DependencyProperty.Register("ParentControl", typeof(IESMSControl), typeof(MessagesTitleBar));

        public static readonly DependencyProperty SelectedMessagePartsProperty =
            DependencyProperty.Register("SelectedMessageParts", typeof(List<MessagePart>), typeof(MessagesTitleBar));

        public static readonly DependencyProperty SelectedChatProperty =
            DependencyProperty.Register("SelectedChat", typeof(Chat), typeof(MessagesTitleBar));

        public static readonly DependencyProperty FilterDateStartProperty =
            DependencyProperty.Register("FilterDateStart", typeof(DateTime?), typeof(MessagesTitleBar));

        public static readonly DependencyProperty FilterDateEndProperty =
            DependencyProperty.Register("FilterDateEnd", typeof(DateTime?), typeof(MessagesTitleBar));

        /// <summary>
        /// The properties were registered without change callbacks. The callbacks are attached here
        /// by overriding their metadata for this type, with GetDependencyProperty being handed the
        /// name of each static field.
        /// </summary>
        static MessagesTitleBar(){
            var OldestMessageDayPropertyDependency = iExplorer.Utilities.MPUtilities.GetDependencyProperty(typeof(MessagesTitleBar), "OldestMessageDayProperty");
            var NewestMessageDayPropertyDependency = iExplorer.Utilities.MPUtilities.GetDependencyProperty(typeof(MessagesTitleBar), "NewestMessageDayProperty");

            OldestMessageDayPropertyDependency.OverrideMetadata(typeof(MessagesTitleBar), new FrameworkPropertyMetadata(OnOldestDayChanged));
            NewestMessageDayPropertyDependency.OverrideMetadata(typeof(MessagesTitleBar), new FrameworkPropertyMetadata(OnNewestDayChanged));
        }

        static void OnOldestDayChanged(DependencyObject d, DependencyPropertyChangedEventArgs e){
            var dtFilter = (MessagesTitleBar)d;
            // For example, if OldestMessageDay changes from null to a day, FilterDateStart takes
            // that day, replacing any start the user had picked.
            dtFilter.FilterDateStart = dtFilter.OldestMessageDay;
        }

        static void OnNewestDayChanged(DependencyObject d, DependencyPropertyChangedEventArgs e){
            var dtFilter = (MessagesTitleBar)d;
            dtFilter.FilterDateEnd = dtFilter.NewestMessageDay;
        }

        void MessagesTitleBar_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e){
            // Binding a different data context resets both ends of the filter to the current
            // oldest and newest days, dropping any range chosen before.
            this.FilterDateStart = this.OldestMessageDay;
            this.FilterDateEnd = this.NewestMessageDay;
        }

        private void CalendarButton_Click(object sender, RoutedEventArgs e){

            // Each calendar button carries its target DatePicker in Tag, so one handler serves
            // both the start and the end picker.
            var targetPicker = (DatePicker)((Button)sender).Tag;

            if (targetPicker == this.dp_dateRangeStart){
                this.FilterDateStart = this.OldestMessageDay;
            } else if (targetPicker == this.dp_dateRangeEnd){
                this.FilterDateEnd = this.NewestMessageDay;
            }

            // The dropdown is closed for any target picker, even one that matched neither branch
            // and so had no value reset.
            targetPicker.IsDropDownOpen = false;
        }

        public event PropertyChangedEventHandler PropertyChanged;
        public virtual void OnPropertyChanged(string propertyName){
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null){
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        private void mi_ExportSelectedMessages_Click(object sender, RoutedEventArgs e){
            // The export handlers pass sender and event arguments on unchanged to ParentControl.
            // If ParentControl is unset, this line throws.
            ParentControl.mi_ExportSelectedMessages_Click(sender, e);
        }

        private void mi_ExportChat_Click(object sender, RoutedEventArgs e){
            ParentControl.mi_ExportChat_Click(sender, e);
        }

        private void btn_ExportAll_Click(object sender, RoutedEventArgs e){
            ParentControl.btn_ExportAll_Click(sender, e);
        }

        private void mi_Preferences_Click(object sender, RoutedEventArgs e){
            // Opens the settings and switches them to the messages tab, the same way the backup
            // panels open their own tab.
            IEMainWindow.ActiveWindow.SettingsIsOpen = true;
            IEPreferences.SharedInstance.ActivateTab(IEPreferences.PrefTabs.Messages);
        }
    }

    public partial class MessagesDatePicker : DatePicker{

        /// <summary>
        /// Extra properties that a template can bind a button's text and enabled state to. The
        /// enabled state is bool?, so it can also be left unset as null.
        /// </summary>
        public static readonly DependencyProperty ButtonTextProperty =
            DependencyProperty.Register("ButtonText", typeof(string), typeof(MessagesDatePicker));

        public static readonly DependencyProperty ButtonEnabledProperty =
            DependencyProperty.Register("ButtonEnabled", typeof(bool?), typeof(MessagesDatePicker));

    }

}
