/*
 * Welcome dialog with continue, register and get-code buttons. Each button starts a storyboard
 * that fades the main grid's opacity from 1 to 0 over 0.3 seconds; when the fade completes, the
 * main window's MDDialog is cleared if it still holds this screen. The storyboard is built when
 * the grid loads, so the buttons depend on that load having happened.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using iExplorer.Utilities;

namespace iExplorer
{
    internal partial class IEWelcomeScreen : UserControl
    {
        private Storyboard hideWelcomeScreenStoryboard;
        private readonly IEMainWindow _mainWindow;

        public IEWelcomeScreen(IEMainWindow mainWin)
        {
            InitializeComponent();
            _mainWindow = mainWin;
        }

        private void grd_MainGrid_Loaded(object sender, RoutedEventArgs e)
        {
            SetupFadeAnimation();
        }

        private void SetupFadeAnimation()
        {
            DoubleAnimation fadeOut = new DoubleAnimation();
            fadeOut.From = 1.0;
            fadeOut.To = 0.0;
            fadeOut.Duration = new Duration(TimeSpan.FromSeconds(0.3));

            hideWelcomeScreenStoryboard = new Storyboard();
            hideWelcomeScreenStoryboard.Children.Add(fadeOut);
            // The target is found by name in the name scope of the element passed to Begin, here
            // this control.
            Storyboard.SetTargetName(fadeOut, grd_MainGrid.Name);
            Storyboard.SetTargetProperty(fadeOut, new PropertyPath(UIElement.OpacityProperty));
            hideWelcomeScreenStoryboard.Completed += new EventHandler(OnAnimationCompleted);
        }

        private void OnAnimationCompleted(object sender, EventArgs e)
        {
            HideWelcomeScreen();
        }

        private void HideWelcomeScreen()
        {
            // Cleared only while this screen is still the active dialog, so another dialog set
            // during the fade stays.
            if (IEMainWindow.ActiveWindow?.MDDialog == this) IEMainWindow.ActiveWindow.MDDialog = null;
        }

        private void btn_Continue_Click(object sender, RoutedEventArgs e)
        {
            hideWelcomeScreenStoryboard.Begin(this);
        }

        private void btn_GetRegCode_Click(object sender, RoutedEventArgs e)
        {
            MPUtilities.OpenPurchasePageURLInBrowser();
            // Reuses the register handler, so the purchase page opens and then the fade and the
            // register dialog follow.
            btn_RegisterNow_Click(sender, e);
        }

        private void btn_RegisterNow_Click(object sender, RoutedEventArgs e)
        {
            hideWelcomeScreenStoryboard.Begin(this);
            // The register dialog opens right away while the fade is still running.
            IERegisterWindowDialog registerDialog = new IERegisterWindowDialog();
            registerDialog.ShowModal();
        }
    }
}
