/*
 * Presents results after an automatic iTunes transfer and can slide over to a review page. The two
 * page controls come from the XAML and receive this window as their parent. ShowReviewScreen runs
 * a half-second slide. A one-shot timer then starts a second phase, which removes the results page
 * and shrinks the content area.
 */
using iExplorer.Main_Window.Special_Views.Media.Post_Auto_Transfer;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEPostiTunesRecoverWindow.xaml
    /// </summary>
    public partial class IEPostiTunesRecoverWindow : Window
    {
        IEPostAutoTransferResultsPage resultsPage;
        IEPostAutoTransferReviewPage reviewPage;

        public IEPostiTunesRecoverWindow(string deviceName)
        {
            InitializeComponent();

            // Both pages get a reference back to this window before any results are shown.
            resultsPageCtrl._parentWindow = this;
            reviewPageCtrl._parentWindow = this;

            resultsPage = resultsPageCtrl;
            reviewPage = reviewPageCtrl;
        }


        /// <summary>
        /// After an automatic transfer: the results page shows what was imported.
        /// </summary>
        public IEPostiTunesRecoverWindow(string deviceName, iTunesRecoverResults results) : this(deviceName)
        {
            // Runs after the chained constructor, so the page controls are already wired up.
            resultsPageCtrl.UpdateDisplayResults(results);
        }

        private void btn_Close_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        void ShowReviewScreenAnimationPhaseTwo()
        {
            // The timer callback runs off the UI thread, so the visual-tree changes are marshalled
            // through the Dispatcher.
            Dispatcher.BeginInvoke(new Action(() =>
            {
                
                    //push review, pull up app size
                    grid_ContentArea.Children.Remove(resultsPage);

                    // Animates from the current rendered height down to 200 over half a second.
                    DoubleAnimation anim = new DoubleAnimation(grid_ContentArea.ActualHeight, 200, TimeSpan.FromSeconds(0.5));
                    Storyboard storyBoard = new Storyboard();
                    storyBoard.Children.Add(anim);
                    Storyboard.SetTargetName(anim, grid_ContentArea.Name);
                    Storyboard.SetTargetProperty(anim, new PropertyPath(HeightProperty));
                    storyBoard.Begin(this);
            }));
        }

        public void ShowReviewScreen()
        {
            //Need to kick off the Review Screen
            //push results page out

            ThicknessAnimation marginAnimation = new ThicknessAnimation(new Thickness(-1 * grid_ContentArea.ActualWidth, 0, 0, 0), TimeSpan.FromSeconds(0.5));

            Storyboard slideOutStoryboard = new Storyboard();

            slideOutStoryboard.Children.Add(marginAnimation);
            Storyboard.SetTargetName(marginAnimation, resultsPage.Name);
            Storyboard.SetTargetProperty(marginAnimation, new PropertyPath(MarginProperty));


            // Brings the review page's margin to zero at the same time, sliding it into place.
            ThicknessAnimation marginAnimation2 = new ThicknessAnimation(new Thickness(0, 0, 0, 0), TimeSpan.FromSeconds(0.5));

            slideOutStoryboard.Children.Add(marginAnimation2);
            Storyboard.SetTargetName(marginAnimation2, reviewPage.Name);
            Storyboard.SetTargetProperty(marginAnimation2, new PropertyPath(MarginProperty));

            slideOutStoryboard.Begin(this);

            //pull up app size 

            var timer = new System.Threading.Timer((obj) =>
            {
                // Due after 500 ms with period -1, so it fires once, just as the 0.5 s slide ends.
                ShowReviewScreenAnimationPhaseTwo();

            }, null, 500, -1);
            
        }


    }
}
