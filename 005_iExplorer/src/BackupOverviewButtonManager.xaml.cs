/*
 * Lays out a supplied list of button items in a fixed-width grid, three per row, and exposes
 * bindable rollover text and visibility. The constructor keeps the parent control and builds the
 * XAML components. It then assigns the list and places each button by margin offsets on the UI
 * thread. Each property setter raises PropertyChanged only when the new value differs from the
 * stored one.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media.Animation;
using iExplorer.Main_Window.Special_Views.Device_Overview;
using Microsoft.Win32;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for BackupOverviewButtonManager.xaml
    /// </summary>
    public partial class BackupOverviewButtonManager : System.Windows.Controls.UserControl, System.ComponentModel.INotifyPropertyChanged
    {
        BackupOverviewControl _parent_backupOverviewControl;

        List<BackupOverviewButtonItem> _buttonList;
        public List<BackupOverviewButtonItem> ButtonList
        {
            get { return _buttonList; }
            private set
            {
                if (object.Equals(_buttonList, value)) return;
                _buttonList = value;
                OnPropertyChanged("ButtonList");
            }
        }
        const double btnMargin = 10;

        public BackupOverviewButtonManager(BackupOverviewControl backupOverviewCtrl, List<BackupOverviewButtonItem> buttonList)
        {
            _parent_backupOverviewControl = backupOverviewCtrl;


            // Must run before AddButtonsToView, because grid_buttonArea is created by the
            // generated component code.
            InitializeComponent();


            ButtonList = buttonList;
            AddButtonsToView(buttonList, 3);   // Show three per row
        }

        void AddButtonsToView(List<BackupOverviewButtonItem> buttonList, int numOfColumns)
        {
            // Invoke runs the layout synchronously on the UI thread, so the constructor returns
            // only after every button is placed.
            this.Dispatcher.Invoke((Action)(() =>
            {
                grid_buttonArea.Children.Clear();

                // Every button is laid out using the first button's size, and an empty list throws
                // here.
                BackupOverviewButtonItem firstBtn = buttonList[0];
                double btnWidth = firstBtn.Width;
                double btnHeight = firstBtn.Height;
                // For example, buttons 100 wide in 3 columns give 300 plus two 10-unit gaps, a
                // width of 320.
                grid_buttonArea.Width = (btnWidth * numOfColumns) + (btnMargin * (numOfColumns - 1));                // Set the width of the btn backing area

                int column = 0;
                int row = 0;
                foreach (BackupOverviewButtonItem btn in buttonList)
                {
                    grid_buttonArea.Children.Add(btn);

                    // RegisterName needs each button's Name to be distinct within this control's
                    // namescope.
                    this.RegisterName(btn.Name, btn); // register btn so that it can be targeted in animation

                    // Position it according to column and row params
                    var x = (btnMargin + btnWidth) * column;
                    // Buttons are positioned by top-left margins rather than grid cells; with
                    // 100x50 buttons, the fourth sits at column 0, row 1, giving a margin of (0,
                    // 60).
                    btn.Margin = new Thickness(x, (btnMargin + btnHeight) * row, 0, 0);
                    btn.HorizontalAlignment = HorizontalAlignment.Left;
                    btn.VerticalAlignment = VerticalAlignment.Top;

                    btn.Opacity = 1; // show it

                    column++;
                    // Wraps to the next row once numOfColumns buttons have been placed.
                    if (column == numOfColumns)
                    {
                        column = 0;
                        row++;
                    }
                }
            }));
        }

        string _rolloverText;
        public string RolloverText
        {
            get { return _rolloverText; }
            set
            {
                if (string.Equals(_rolloverText, value)) return;
                _rolloverText = value;
                OnPropertyChanged("RolloverText");
            }
        }

        Visibility _rolloverVisibility;
        public Visibility RolloverVisibility
        {
            get { return _rolloverVisibility; }
            set
            {
                if (_rolloverVisibility == value) return;
                _rolloverVisibility = value;
                OnPropertyChanged("RolloverVisibility");
            }
        } 


        // INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;
        public virtual void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate first keeps a handler removed after the null check from leaving
            // a null to invoke.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }

}
