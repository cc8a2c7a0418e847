/*
 * Shows the outcome of a recovery in a window that hosts a results page and a review page inside
 * grid_ContentArea. Moving to the review screen runs in two phases. First, a half-second slide
 * pushes the results page off to the left while the review page's margin goes to zero. Then a
 * one-shot 500 ms timer removes the results page and shrinks the content area to a height of 200.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Media;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Windows.Media.Animation;
using iExplorer.Utilities;
using Microsoft.Win32;


namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEPostiTunesRecoverWindow.xaml
    /// </summary>
    internal partial class IEPostiTunesRecoverWindow : Window
    {
        private Main_Window.Special_Views.Media.Post_Auto_Transfer.IEPostAutoTransferResultsPage resultsPage;
        private Main_Window.Special_Views.Media.Post_Auto_Transfer.IEPostAutoTransferReviewPage reviewPage;

        public IEPostiTunesRecoverWindow(string deviceName, iTunesRecoverResults results)
        {
            InitializeComponent();

            // Both pages are created by XAML through their parameterless constructors, so the
            // back-reference their buttons use is set here, before any click can arrive.
            resultsPageCtrl._parentWindow = this;
            reviewPageCtrl._parentWindow = this;

            resultsPage = resultsPageCtrl;
            reviewPage = reviewPageCtrl;

            resultsPageCtrl.UpdateDisplayResults(results);
        }

        private void btn_Close_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void ShowReviewScreenAnimationPhaseTwo()
        {
            // The timer callback runs on a thread-pool thread, so the visual changes are passed to
            // the window's dispatcher.
            this.Dispatcher.BeginInvoke(new Action(()=>{
                grid_ContentArea.Children.Remove(resultsPage);

                DoubleAnimation da = new DoubleAnimation(grid_ContentArea.ActualHeight, 200, TimeSpan.FromSeconds(.5));

                Storyboard sb = new Storyboard();
                sb.Children.Add(da);

                Storyboard.SetTargetName(da, grid_ContentArea.Name);
                Storyboard.SetTargetProperty(da, new PropertyPath(Grid.HeightProperty));

                // Target names are resolved in this window's name scope, which is why the
                // storyboard begins against the window.
                sb.Begin(this);
            }));
        }
        
        public void ShowReviewScreen()
        {
            // Moving the left margin back by the full current width slides the results page just
            // out of view.
            ThicknessAnimation taResultsMargin = new ThicknessAnimation(new Thickness(-1 * grid_ContentArea.ActualWidth, 0, 0, 0), TimeSpan.FromSeconds(.5));

            Storyboard sb = new Storyboard();
            sb.Children.Add(taResultsMargin);

            Storyboard.SetTargetName(taResultsMargin, resultsPage.Name);
            Storyboard.SetTargetProperty(taResultsMargin, new PropertyPath(Grid.MarginProperty));

            ThicknessAnimation taReviewMargin = new ThicknessAnimation(new Thickness(0, 0, 0, 0), TimeSpan.FromSeconds(.5));
            sb.Children.Add(taReviewMargin);

            Storyboard.SetTargetName(taReviewMargin, reviewPage.Name);
            Storyboard.SetTargetProperty(taReviewMargin, new PropertyPath(Grid.MarginProperty));

            sb.Begin(this);

            // The 500 ms due time matches the half-second slide, and a period of -1 disables
            // repeats, so phase two runs once, after the slide.
            Timer t = new Timer((obj)=> {
                ShowReviewScreenAnimationPhaseTwo();
            }, null, 500, -1);
        }
    }
}
