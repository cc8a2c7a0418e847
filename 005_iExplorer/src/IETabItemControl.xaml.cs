/*
 * Hosts one tab's content. The center area swaps in a view control, chosen by an item's
 * center-area view mode and mostly created on first use, beside a shared path bar, nav bar,
 * preview pane and search box. updateCenterContentAreaWithFSI gets the view through
 * getCenterUserControlForType, whose property getters also reset the search box. It then puts that
 * view first in centerViewArea, with an optional photo-export bar, an encrypted-backup overlay or
 * a loading panel added after it. Search text flows from tb_Search through FilterTextChanged to
 * whichever control sits first in centerViewArea. A static list records every tab created, and a
 * converter decides when the search placeholder shows.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.ComponentModel;
using TorriVo;
using System.Windows.Media.Imaging;
using System.Windows.Controls.Primitives;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Data;
using static iExplorer.Utilities.MPUtilities;

namespace iExplorer {
    /// <summary>
    /// Interaction logic for IETabItemControl.xaml
    /// </summary>
    public partial class IETabItemControl : UserControl {
        public readonly IEMainWindow ParentWindow;
        public readonly IETabControl ParentTabController;

        /// <summary>
        /// Opened under btn_ViewModeMenu to let the user pick an explorer view type; because
        /// StaysOpen is false, a click outside closes it.
        /// </summary>
        private Popup changeViewPopup;

        private IEExplorerControl _explorerControl;
        private IEMediaControl _mediaControl;
        private IEDeviceOverviewControl _deviceOverviewControl;
        private IEAddressBookControl _addressBookControl;
        private IECalendarControl _calendarControl;
        private IECallHistoryControl _callHistoryControl;
        private IESMSControl _smsControl;
        private IEVoicemailControl _voicemailControl;
        private IENotesControl _notesControl;
        private IESafariControl _safariControl;
        private VoiceMemosControl _voiceMemosControl;
        private Main_Window.Special_Views.Backups.BackupTableControl _backupTableControl;
        private IECenterViewAreaUserControl _welcomeControl;

        /// <summary>
        /// The item most recently shown in the center area, set each time
        /// updateCenterContentAreaWithFSI gets a non-null item.
        /// </summary>
        IEFileSystemItem _centerAreaControlFSI;

        /// <summary>
        /// Width of the preview column, column 2, before it was last collapsed to zero, so showing
        /// the preview again restores the user's size; it starts at 260 before any hide.
        /// </summary>
        private GridLength _previousLastRowWidth = new GridLength(260);

        #region properties

        /// <summary>
        /// The search reset runs on every read, not only on creation, so any code reading this
        /// property also clears the search text and sets its placeholder.
        /// </summary>
        public IEExplorerControl ExplorerControl {
            get {
                SetupSearchBox(true, "Search iExplorer");
                if (_explorerControl == null)
                    _explorerControl = new IEExplorerControl(this);
                return _explorerControl;
            }
        }

        /// <summary>
        /// Unlike the other view getters, this one does not call SetupSearchBox, so the search box
        /// keeps whatever state the previous view left.
        /// </summary>
        public IEMediaControl mediaControl {
            get {
                if (_mediaControl == null)
                    _mediaControl = new IEMediaControl(this);
                return _mediaControl;
            }
        } 
        
        /// <summary>
        /// A new overview control is built on every read and replaces the stored one, so each visit
        /// starts from a fresh instance.
        /// </summary>
        public IEDeviceOverviewControl deviceOverviewControl {
            get {
                SetupSearchBox(false, "");
                _deviceOverviewControl = new IEDeviceOverviewControl(this);
                return _deviceOverviewControl;
            }
        } 
        
        public IEAddressBookControl AddressBookControl {
            get {
                SetupSearchBox(true, "Search Address Book");

                if (_addressBookControl == null)
                    _addressBookControl = new IEAddressBookControl();
                return _addressBookControl;
            }
        }

        public IECalendarControl CalendarControl {
            get {
                SetupSearchBox(false, "");
                if (_calendarControl == null)
                    _calendarControl = new IECalendarControl();
                return _calendarControl;
            }
        }

        public IECallHistoryControl CallHistoryControl {
            get {
                SetupSearchBox(true, "Search Call History");
                if (_callHistoryControl == null)
                    _callHistoryControl = new IECallHistoryControl();
                return _callHistoryControl;
            }
        }

        public IESMSControl SMSControl {
            get {
                SetupSearchBox(true, "Search Messages");
                if (_smsControl == null)
                    _smsControl = new IESMSControl(this);
                return _smsControl;
            }
        }

        public IEVoicemailControl VoicemailControl {
            get {
                SetupSearchBox(true, "Search Voicemail");
                if (_voicemailControl == null)
                    _voicemailControl = new IEVoicemailControl();
                return _voicemailControl;
            }
        }

        public IENotesControl NotesControl {
            get {
                SetupSearchBox(true, "Search Selected Note");
                if (_notesControl == null)
                    _notesControl = new IENotesControl();
                return _notesControl;
            }
        }

        public IESafariControl SafariControl {
            get {
                SetupSearchBox(true, "Search Safari");
                if (_safariControl == null)
                    _safariControl = new IESafariControl();
                return _safariControl;
            }
        }

        /// <summary>
        /// Clearing the text raises tb_Search_TextChanged if the box held text, which sends an
        /// empty filter to the control still first in centerViewArea. During a view switch that is
        /// the outgoing control, because the new one is fetched before the children are cleared.
        /// </summary>
        public void SetupSearchBox(bool isEnabled, string emptyText) {
            tb_Search.Text = "";
            tb_Search.IsEnabled = isEnabled;
            tb_EmptySearchString.Text = emptyText;
        }

        #endregion properties

        /// <summary>
        /// Registers the instance in the static list before anything else, under the same lock
        /// AllInstances uses to copy it.
        /// </summary>
        public IETabItemControl(IETabControl prntTabCtrl, IEMainWindow prntMainWindow) {
            lock (_allInstances) {
                _allInstances.Add(this);
            }

            ParentWindow = prntMainWindow;
            ParentTabController = prntTabCtrl;

            InitializeComponent();

            // The popup child gets this tab so a chosen view type can come back through
            // ChangeViewType and CloseViewTypePopup.
            changeViewPopup = new Popup();
            ChangeViewTypeControl popupChild = new ChangeViewTypeControl(this);
            popupChild.Width = 175;
            popupChild.Height = 195;
            changeViewPopup.Child = popupChild;
            changeViewPopup.PlacementTarget = btn_ViewModeMenu;
            changeViewPopup.StaysOpen = false;

            img_ViewMode.Source = new BitmapImage(new Uri(@"pack://application:,,,/Images/View Types/Details.png"));

            previewControl.ParentTabItemControl = this;
            navbarControl.ParentTabItemControl = this;
            pathControl.ParentTabItemControl = this;

            // The preview starts hidden; updateCenterContentAreaWithFSI shows it once an item that
            // has a preview is displayed.
            PreviewSplitter.Visibility = Visibility.Collapsed;
            previewGrid.Visibility = Visibility.Collapsed;
            // With a null item the update changes neither the center area nor the preview column,
            // so the tab starts with whatever the XAML places there.
            updateCenterContentAreaWithFSI(null);
        }

        #region main functions

        /// <summary>
        /// fsi must not be null, because DisplayName is read at once. getCenterUserControlForType
        /// runs for its side effects: it enables or disables the view-mode button and may create
        /// the view and reset search. The ExplorerControl getter then resets the search box again,
        /// to "Search iExplorer".
        /// </summary>
        public void UpdateFSI(IEFileSystemItem fsi) {
            Console.Out.WriteLine("Updating fsi {0}", fsi.DisplayName);

            getCenterUserControlForType(fsi.CenterAreaViewMode);

            ExplorerControl.RefreshWithFSI(fsi);
        }

        public IEFileSystemItem SelectedFSI {
            get { return null; }
        }

        /// <summary>
        /// Returns a copy taken under the lock, so callers can walk the list while other threads
        /// add tabs.
        /// </summary>
        private static List<IETabItemControl> AllInstances() {
            List<IETabItemControl> allinstances = null;
            lock (_allInstances) {
                allinstances = new List<IETabItemControl>(_allInstances);
            }
            return allinstances;
        }

        /// <summary>
        /// The view-mode button is disabled first and re-enabled only for Explorer and the default
        /// case, since view types apply only to the explorer list. VoiceMemos, Welcome and Backups
        /// are created inline and do not touch the search box. Example: Notes returns NotesControl
        /// with the button disabled and the placeholder "Search Selected Note".
        /// </summary>
        private IECenterViewAreaUserControl getCenterUserControlForType(IECenterAreaViewMode type) {
            btn_ViewModeMenu.IsEnabled = false;
            switch (type) {
                case IECenterAreaViewMode.DeviceOverview:
                    return deviceOverviewControl;

                case IECenterAreaViewMode.Explorer:
                    btn_ViewModeMenu.IsEnabled = true;
                    return ExplorerControl;

                case IECenterAreaViewMode.AddressBook:
                    return AddressBookControl;

                case IECenterAreaViewMode.Calendar:
                    return CalendarControl;

                case IECenterAreaViewMode.CallHistory:
                    return CallHistoryControl;

                case IECenterAreaViewMode.MediaLibrary:
                    return mediaControl;

                case IECenterAreaViewMode.Notes:
                    return NotesControl;

                case IECenterAreaViewMode.Safari:
                    return SafariControl;

                case IECenterAreaViewMode.SMS:
                    return SMSControl;

                case IECenterAreaViewMode.Voicemail:
                    return VoicemailControl;

                case IECenterAreaViewMode.VoiceMemos:
                    return _voiceMemosControl ?? (_voiceMemosControl = new VoiceMemosControl());

                case IECenterAreaViewMode.Welcome:
                    return _welcomeControl ?? (_welcomeControl = new IECenterViewAreaUserControl { Content = new Main_Window.Special_Views.WelcomeTab() });

                case IECenterAreaViewMode.Backups:
                    return _backupTableControl ?? (_backupTableControl = new Main_Window.Special_Views.Backups.BackupTableControl(this));

                default:
                    btn_ViewModeMenu.IsEnabled = true;
                    return ExplorerControl;
            }
        }

        /// <summary>
        /// The child order matters: the view goes in at index 0, which CurrentCenterControl relies
        /// on, and the photo bar and encrypted overlay are added after it, so they draw above it in
        /// the panel. Example of the preview column: the user drags it to 300, opens an SMS root,
        /// and the width is saved as 300 and set to 0; opening a folder afterwards restores 300.
        /// </summary>
        public void updateCenterContentAreaWithFSI(IEFileSystemItem fsi) {
            CurrentCenterControl();
            IECenterAreaViewMode newViewMode = IECenterAreaViewMode.Explorer;

            if (fsi != null) {
                newViewMode = fsi.CenterAreaViewMode;

                // this gets the new control, based on the type of the incoming FSI
                IECenterViewAreaUserControl newCenterControl = getCenterUserControlForType(newViewMode);

                centerViewArea.Children.Clear();
                centerViewArea.Children.Add(newCenterControl);
                // Must run after the view is added, because it adds the photo bar as a later child
                // and sets the view's margin.
                UpdateWithPhotoExportControlsIfNeeded(fsi, newCenterControl);
                // A backup that still needs its password shows the password entry over the view.
                if (fsi.BackupRootFSI?.Backup?.OverlayMode == BackupOverlayMode.EncryptedBackup)
                    centerViewArea.Children.Add(new Main_Window.Special_Views.Backup.Backup_State_Controls.EncryptedBackupControl { DataContext = fsi.BackupRootFSI });

                // The path bar and the view are told about the item only after the view is placed
                // in the tree.
                _centerAreaControlFSI = fsi;
                newCenterControl.SetCurrentParentFSI(fsi);
                pathControl.SetCurrentFSI(fsi);
            }

            if (fsi != null) {
                if (fsi.FSIType == FSItemType.Device || fsi.FSIType == FSItemType.NotesRoot || fsi.FSIType == FSItemType.SMSRoot || fsi.FSIType == FSItemType.SafariRoot || fsi.FSIType == FSItemType.CallHistoryRoot || fsi.FSIType == FSItemType.CalendarRoot) {
                    // hide the preview control
                    previewGrid.Visibility = Visibility.Collapsed;
                    PreviewSplitter.Visibility = Visibility.Collapsed;

                    GridLength temp = grd_MainViewArea.ColumnDefinitions[2].Width;
                    // Saving only a positive width keeps two hides in a row from overwriting the
                    // saved size with 0.
                    if (temp.Value > 0) {
                        _previousLastRowWidth = grd_MainViewArea.ColumnDefinitions[2].Width;
                    }

                    grd_MainViewArea.ColumnDefinitions[2].Width = new GridLength(0);
                }
                else {
                    // Show the preview control
                    PreviewSplitter.Visibility = Visibility.Visible;
                    previewGrid.Visibility = Visibility.Visible;

                    // Restores only a collapsed column, so a width the user set while the preview
                    // was showing is kept.
                    if (grd_MainViewArea.ColumnDefinitions[2].Width.Value <= 0) {
                        grd_MainViewArea.ColumnDefinitions[2].Width = _previousLastRowWidth;
                    }
                }
            }
        }

        /// <summary>
        /// Views are cached and reused, so the margin is also reset to 0 for non-photo items;
        /// otherwise the 48-unit gap reserved for the bar would remain after leaving a photo view.
        /// </summary>
        private void UpdateWithPhotoExportControlsIfNeeded(IEFileSystemItem fsi, IECenterViewAreaUserControl ctrlToAdd) {
            if (IsFSIPhotoRelated(fsi.FSIType)) {
                ctrlToAdd.Margin = new Thickness(0, 0, 0, 48);
                ExplorerPhotosVideosBottomBar photoExportControls = new ExplorerPhotosVideosBottomBar(fsi);
                centerViewArea.Children.Add(photoExportControls);
            }
            else {
                ctrlToAdd.Margin = new Thickness(0);
            }
        }

        private bool IsFSIPhotoRelated(FSItemType type) {
            switch (type) {
                case FSItemType.PhotosRoot:
                case FSItemType.PhotoAlbum:
                case FSItemType.Photo:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Returns null when the area is empty or when index 0 holds something that is not a view
        /// control, for example the loading panel if it was added to an empty area.
        /// </summary>
        private IECenterViewAreaUserControl CurrentCenterControl() {
            IECenterViewAreaUserControl ieSubControl = null;

            if (centerViewArea != null && centerViewArea.Children.Count > 0) {
                try {
                    ieSubControl = (IECenterViewAreaUserControl)centerViewArea.Children[0];

                }
                catch (Exception) {
                    return null;
                }
            }

            return ieSubControl;
        }

        /// <summary>
        /// Any failure along the chain to the active tab is logged and yields null, so callers must
        /// handle a null result.
        /// </summary>
        public static IETabItemControl GlobalActiveTabItemControl {
            get {
                try {
                    return IEMainControl.ActiveMainControl.iETabControl1.ActiveTabItemControl;
                }
                catch (Exception) {
                    LogViewer.LogEvent("Problem returning GlobalActiveTabItemControl");
                }

                return null;
            }
        }

        #endregion main functions

        #region Search Methods

        private void btn_CycleViewMode_Click(object sender, RoutedEventArgs e) {
        }

        private void btn_ViewModeMenu_Click(object sender, RoutedEventArgs e) {
            ShowViewTypePopup();
        }

        /// <summary>
        /// Works on the field, not the property, so changing the view type neither creates the
        /// explorer control nor clears the search box. Before the explorer control exists, the call
        /// does nothing, and an unlisted mode leaves the icon unchanged.
        /// </summary>
        public void ChangeViewType(IEExplorerViewMode viewType) {
            if (_explorerControl != null) {
                _explorerControl.UpdateViewType(viewType);

                switch (viewType) {
                    case IEExplorerViewMode.Details:
                        img_ViewMode.Source = new BitmapImage(new Uri(@"pack://application:,,,/Images/View Types/Details.png"));
                        break;
                    case IEExplorerViewMode.SmallIcons:
                        img_ViewMode.Source = new BitmapImage(new Uri(@"pack://application:,,,/Images/View Types/Small_Icons.png"));
                        break;
                    case IEExplorerViewMode.MediumIcons:
                        img_ViewMode.Source = new BitmapImage(new Uri(@"pack://application:,,,/Images/View Types/Medium_Icons.png"));
                        break;
                    case IEExplorerViewMode.LargeIcons:
                        img_ViewMode.Source = new BitmapImage(new Uri(@"pack://application:,,,/Images/View Types/Large_Icons.png"));
                        break;
                    case IEExplorerViewMode.Tiles:
                        img_ViewMode.Source = new BitmapImage(new Uri(@"pack://application:,,,/Images/View Types/Tiles.png"));
                        break;
                    default:
                        break;
                }
            }
        }

        private void ShowViewTypePopup() {
            changeViewPopup.IsOpen = true;
        }

        /// <summary>
        /// Public so the popup's child control can close the popup after a choice.
        /// </summary>
        public void CloseViewTypePopup() {
            changeViewPopup.IsOpen = false;
        }

        private void tb_Search_GotFocus(object sender, RoutedEventArgs e) {
        }

        private void tb_Search_LostFocus(object sender, RoutedEventArgs e) {
        }

        private void BeginSearch(object sender, KeyEventArgs e) {
            switch (e.Key) {
                case Key.Enter:
                    break;
                case Key.Escape:
                    break;
            }
        }

        private void btn_Back_Click(object sender, RoutedEventArgs e) {
            ParentWindow.MoveBackInHistory();
        }

        private void btn_Forward_Click(object sender, RoutedEventArgs e) {
            ParentWindow.MoveForwardInHistory();
        }

        #endregion Search Methods

        /// <summary>
        /// Filtering and the icon swap happen only when a view control is first in the area. With
        /// no view the icon stays as it was. Text shows the clear icon and empty text shows the
        /// magnifier.
        /// </summary>
        private void tb_Search_TextChanged(object sender, TextChangedEventArgs e) {
            IECenterViewAreaUserControl centerArea = CurrentCenterControl();

            if (centerArea != null) {
                centerArea.FilterTextChanged(tb_Search.Text);

                if (!string.IsNullOrEmpty(tb_Search.Text)) {
                    img_SearchImage.Source = new BitmapImage(new Uri(@"pack://application:,,,/Images/searchClearText.png"));
                }
                else {
                    img_SearchImage.Source = new BitmapImage(new Uri(@"pack://application:,,,/Images/searchMagGlass.png"));
                }
            }
        }

        /// <summary>
        /// The image doubles as a clear button. Clearing the text raises TextChanged, which sends
        /// an empty filter to the view and brings back the magnifier; focus returns to the box.
        /// </summary>
        private void btn_SearchImage_Click(object sender, RoutedEventArgs e) {
            if (!string.IsNullOrEmpty(tb_Search.Text)) {
                tb_Search.Text = "";
                tb_Search.Focus();
            }
        }

        private void tb_Search_PreviewMouseDown(object sender, MouseButtonEventArgs e) {
            // A triple click selects all of the text in the box.
            if (e.ClickCount == 3) {
                tb_Search.SelectAll();
            }
        }

        // Shows a shaded UI element over the center area to make the
        // user aware that the UI is currently not usable
        private MPProgressHUDPanel _loadingUIElement;
        /// <summary>
        /// Queued on the control's dispatcher, so it can be called from any thread but takes effect
        /// only later, on the UI thread. One panel is reused. The Parent check keeps it from being
        /// added twice, and the status text is set only when the panel is added, so showing it
        /// again while it is up does not change the text. Added last, it draws over the view.
        /// </summary>
        public void ShowLoadingUIElement(bool willShow, string statusText) {
            this.Dispatcher.BeginInvoke(new Action(delegate() {
                if (_loadingUIElement == null) {
                    _loadingUIElement = new MPProgressHUDPanel();
                }
                if (willShow && _loadingUIElement.Parent == null) {
                    _loadingUIElement.SetStatusText(statusText);
                    
                    centerViewArea.Children.Add(_loadingUIElement);
                } else if (!willShow && centerViewArea.Children.Contains(_loadingUIElement)) {
                    centerViewArea.Children.Remove(_loadingUIElement);
                }
            }));
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
        private static List<IETabItemControl> _allInstances = new List<IETabItemControl>();


    }

    /// <summary>
    /// Shows the search placeholder only while the box is empty and unfocused. Here values[0] is
    /// read as "has no text" and values[1] as "has focus". Example: {true, false} gives Visible;
    /// {false, false} or {true, true} gives Collapsed. If either value is not a bool, the result is
    /// Visible.
    /// </summary>
    internal class SearchTextInputToVisibilityConverter : IMultiValueConverter {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture) {
            if (values[0] is bool && values[1] is bool) {
                bool hasText = !(bool)values[0];

                bool hasFocus = (bool)values[1];

                if (hasFocus || hasText) {
                    return Visibility.Collapsed;
                }
            }

            return Visibility.Visible;
        }

        /// <summary>
        /// Conversion runs only from the bound values to visibility, so a two-way binding using
        /// this converter would throw here.
        /// </summary>
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture) {
            throw new NotSupportedException();
        }
    }
}
