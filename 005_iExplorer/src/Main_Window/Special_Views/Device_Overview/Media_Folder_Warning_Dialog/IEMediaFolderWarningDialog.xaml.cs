/*
 * Warns the user before opening a device's media or root folder and sends their choice back to the
 * device overview control. The two-argument constructor records which folder was clicked. The
 * Agree button stores acceptance for that folder only, saves the settings and then opens it. The
 * other two buttons open the Documents or AwesomeFilesDocs view instead, and every button closes
 * the dialog after calling the parent.
 */
using System.Windows;

namespace iExplorer.Main_Window.Special_Views.Device_Overview.Media_Folder_Warning_Dialog
{
    /// <summary>
    /// Interaction logic for IEMediaFolderWarningDialog.xaml
    /// </summary>
    internal partial class IEMediaFolderWarningDialog : Window
    {
        /// <summary>
        /// Only the two-argument constructor sets these fields; the parameterless constructor
        /// leaves both at their defaults.
        /// </summary>
        IEDeviceOverviewControl _parentDeviceOverviewControl;
        IEMediaFolderWarningDialogSource _clickSource;

        /// <summary>
        /// Tells the Agree handler which accepted-warning setting to store and which overview
        /// button to forward.
        /// </summary>
        public enum IEMediaFolderWarningDialogSource
        {
            MediaFolderClicked,
            RootFolderClicked
        }

        public IEMediaFolderWarningDialog()
        {
            InitializeComponent();
        }

        //Constructor for this Window
        public IEMediaFolderWarningDialog(IEDeviceOverviewControl parentCtrl, IEMediaFolderWarningDialogSource clickSrc)
        {
            _clickSource = clickSrc;
            _parentDeviceOverviewControl = parentCtrl;
            InitializeComponent();
        }

        private void btn_goToDocuments_Click(object sender, RoutedEventArgs e)
        {
            _parentDeviceOverviewControl.deviceOverviewButtonPressed(IEOverViewButtonType.Documents);
            this.Close();
        }

        private void btn_goToAwesomeFiles_Click(object sender, RoutedEventArgs e)
        {
            _parentDeviceOverviewControl.deviceOverviewButtonPressed(IEOverViewButtonType.AwesomeFilesDocs);
            this.Close();
        }

        private void btn_AgreeAndContinue_Click(object sender, RoutedEventArgs e)
        {
            switch(_clickSource) {
                case IEMediaFolderWarningDialogSource.MediaFolderClicked:
                    // Save persists the flag across runs before the parent opens the media folder.
                    Properties.Settings.Default.AcceptedMediaFolderWarning = true;
                    Properties.Settings.Default.Save();
                    _parentDeviceOverviewControl.deviceOverviewButtonPressed(IEOverViewButtonType.MediaFolder);
                    break;
                case IEMediaFolderWarningDialogSource.RootFolderClicked:
                    // Only the root warning's flag is set here, so accepting one warning leaves
                    // the other in place.
                    Properties.Settings.Default.AcceptedRootFolderWarning = true;
                    Properties.Settings.Default.Save();
                    _parentDeviceOverviewControl.deviceOverviewButtonPressed(IEOverViewButtonType.Root);
                    break;
            }
            //Finally, close this window
        	this.Close();
        }
    }
}
