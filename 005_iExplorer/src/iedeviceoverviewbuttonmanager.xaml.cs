/*
 * Shows a grid of overview buttons filtered by category and animates the change whenever the user
 * picks another category. Each category radio button handler collects that category's buttons
 * through buttonsForCategory, picks an animation style from the old and new category, and hands
 * both to animateButtonsToView along with a column count. Button items are created once and cached
 * in buttonList, so the same instances move between layouts and can be found by reference and by
 * registered name. Each animated transition ends with a one-shot timer that rebuilds the grid
 * without animation. perviouslySelectedCategory is the shared state that decides the next
 * animation.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Threading;

namespace iExplorer {
    /// <summary>
    /// Interaction logic for IEDeviceOverviewButtonManager.xaml
    /// </summary>
    public partial class IEDeviceOverviewButtonManager : UserControl {
        /// <summary>
        /// Chosen by directionWithCategoryChange and dispatched in animateButtonsToView.
        /// </summary>
        private enum IEOverviewButtonAnimationDirection { None, Left, Right, Explode };

        /// <summary>
        /// Handed to each button item when GetIEDeviceOverviewButtonItem creates it.
        /// </summary>
        public static readonly DependencyProperty DeviceOverviewControlProperty = DependencyProperty.Register("DeviceOverviewControl", typeof(IEDeviceOverviewControl), typeof(IEDeviceOverviewButtonManager));

        public IEDeviceOverviewControl DeviceOverviewControl {
            get { return GetValue(DeviceOverviewControlProperty) as IEDeviceOverviewControl; }
            set { SetValue(DeviceOverviewControlProperty, value); }
        }

        /// <summary>
        /// Buttons that selectToggleBtn checks and shades as a group.
        /// </summary>
        private List<ToggleButton> allToggleButtons;
        /// <summary>
        /// Gap in layout units between buttons, used across columns, down rows and in the grid
        /// width.
        /// </summary>
        private const double btnMargin = 10;
        /// <summary>
        /// Cache of button items, one per button type, filled lazily by
        /// GetIEDeviceOverviewButtonItem.
        /// </summary>
        public List<IEDeviceOverviewButtonItem> buttonList = new List<IEDeviceOverviewButtonItem>();
        /// <summary>
        /// Category shown last; it starts as Unknown so the first selection is laid out without
        /// animation.
        /// </summary>
        private IEOverviewButtonCategory perviouslySelectedCategory = IEOverviewButtonCategory.Unknown;

        public IEDeviceOverviewButtonManager () {
            InitializeComponent();
        }

        /// <summary>
        /// Walks the button types from Music upward while the integer value stays below 19,
        /// fetching or creating each through GetIEDeviceOverviewButtonItem, so calling it also
        /// fills the cache. A button is kept when its category matches, or for every type when All
        /// is asked for; the result follows enum order, which becomes the grid order.
        /// </summary>
        private List<IEDeviceOverviewButtonItem> buttonsForCategory (IEOverviewButtonCategory cat) {
            List<IEDeviceOverviewButtonItem> returnList = new List<IEDeviceOverviewButtonItem>();

            for (IEOverViewButtonType bType = IEOverViewButtonType.Music; (int)bType < 19; ++bType) {
                IEDeviceOverviewButtonItem oneBtn = GetIEDeviceOverviewButtonItem(bType);
                if (oneBtn.ButtonCategoryWithType == cat || cat == IEOverviewButtonCategory.All) {
                    returnList.Add(oneBtn);
                }
            }

            return returnList;
        }

        /// <summary>
        /// Relies on the numeric order of the category enum: moving to a higher category slides
        /// Left, to a lower one Right. Unknown as the old value (first selection) or an unchanged
        /// category gives None; any switch to or from All gives Explode, which is checked before
        /// the order comparison.
        /// </summary>
        private IEOverviewButtonAnimationDirection directionWithCategoryChange (IEOverviewButtonCategory oldCat, IEOverviewButtonCategory newCat) {
            if (oldCat == IEOverviewButtonCategory.Unknown || oldCat == newCat) { return IEOverviewButtonAnimationDirection.None; }
            if (newCat == IEOverviewButtonCategory.All || oldCat == IEOverviewButtonCategory.All) { return IEOverviewButtonAnimationDirection.Explode; }
            if (newCat > oldCat) { return IEOverviewButtonAnimationDirection.Left; }
            
            return IEOverviewButtonAnimationDirection.Right;
        }

        /// <summary>
        /// Checks only the given button and shades it Gray, unchecking and shading LightGray every
        /// other button in allToggleButtons; passing null unchecks all of them.
        /// </summary>
        private void selectToggleBtn (ToggleButton tbSelected) {
            foreach (ToggleButton toggleBtn in allToggleButtons) {
                toggleBtn.IsChecked = (tbSelected == toggleBtn);

                if (toggleBtn.IsChecked == true) { toggleBtn.Background = Brushes.Gray; }
                else { toggleBtn.Background = Brushes.LightGray; }
            }
        }

        private void btn_media_Click (object sender, RoutedEventArgs e) {
            // Only a radio button that ends up checked triggers a layout. Media uses two columns.
            if ((sender as RadioButton).IsChecked == false) { return; }

            animateButtonsToView(buttonsForCategory(IEOverviewButtonCategory.Media), 2, directionWithCategoryChange(perviouslySelectedCategory, IEOverviewButtonCategory.Media));
            // Stored only after the transition has started, since directionWithCategoryChange
            // needs the previous value.
            perviouslySelectedCategory = IEOverviewButtonCategory.Media;
        }

        private void btn_data_Click (object sender, RoutedEventArgs e) {
            if ((sender as RadioButton).IsChecked == false) { return; }

            // Data and file browsing both use three columns.
            animateButtonsToView(buttonsForCategory(IEOverviewButtonCategory.Data), 3, directionWithCategoryChange(perviouslySelectedCategory, IEOverviewButtonCategory.Data));
            perviouslySelectedCategory = IEOverviewButtonCategory.Data;
        }

        private void btn_files_Click (object sender, RoutedEventArgs e) {
            if ((sender as RadioButton).IsChecked == false) { return; }

            animateButtonsToView(buttonsForCategory(IEOverviewButtonCategory.FileBrowsing), 3, directionWithCategoryChange(perviouslySelectedCategory, IEOverviewButtonCategory.FileBrowsing));
            perviouslySelectedCategory = IEOverviewButtonCategory.FileBrowsing;
        }

        private void btn_all_Click (object sender, RoutedEventArgs e) {
            // Only a RadioButton sender is tested for IsChecked, so the layout also runs when the
            // handler is invoked with any other sender. All uses five columns.
            if ((sender is RadioButton) && (sender as RadioButton).IsChecked == false) { return; }

            animateButtonsToView(buttonsForCategory(IEOverviewButtonCategory.All), 5, directionWithCategoryChange(perviouslySelectedCategory, IEOverviewButtonCategory.All));
            perviouslySelectedCategory = IEOverviewButtonCategory.All;
        }

        #region Animations

        /// <summary>
        /// Places the buttons instantly: clears the grid, re-adds each item in order and sets its
        /// margin from its row and column, so any button not in the list leaves the grid. The work
        /// runs through Dispatcher.Invoke because the one-shot Timer callbacks call this method
        /// from a thread-pool thread. The list must not be empty, and every button is sized like
        /// the first. The parameter hides the field of the same name.
        /// </summary>
        private void animateButtonsToViewWithoutAnimation (List<IEDeviceOverviewButtonItem> buttonList, int numOfColumns) {
            this.Dispatcher.Invoke(() => {
                if (grid_buttonArea == null) { return; }

                grid_buttonArea.Children.Clear();
                IEDeviceOverviewButtonItem sampleButton = buttonList[0];
                double widthOfButton = sampleButton.Width, heightOfButton = sampleButton.Height;
                // Width of the columns plus the gaps between them: three 100-wide buttons give 300
                // + 2 × 10 = 320.
                grid_buttonArea.Width = (widthOfButton * numOfColumns) + (btnMargin * (numOfColumns - 1));
                int currRow = 0, currCol = 0;

                foreach (IEDeviceOverviewButtonItem newBtn in buttonList) {
                    grid_buttonArea.Children.Add(newBtn);
                    this.RegisterName(newBtn.Name, newBtn);
                    double leftMargin = (btnMargin + widthOfButton) * currCol;
                    // Each cell is a button plus btnMargin; with 100×40 buttons, column 2 of row 1
                    // sits at left 220, top 50.
                    newBtn.Margin = new Thickness(leftMargin, (btnMargin + heightOfButton) * currRow, 0, 0);
                    newBtn.HorizontalAlignment = HorizontalAlignment.Left;
                    newBtn.VerticalAlignment = VerticalAlignment.Top;
                    newBtn.Opacity = 1;

                    ++currCol;
                    // Wraps to the next row after numOfColumns buttons; with three columns the
                    // fourth button starts row 1, column 0.
                    if (currCol == numOfColumns) {
                        currCol = 0;
                        ++currRow;
                    }
                }
            });
        }

        /// <summary>
        /// Slides the grid's current buttons out sideways while fading them, and slides the new
        /// list in from the other side while fading it in, all over 0.25 seconds. animateLeft true
        /// moves old content toward the left and brings new content in from the right.
        /// </summary>
        private void animateButtonsToViewLeftOrRight (List<IEDeviceOverviewButtonItem> buttonList, int numOfColumns, bool animateLeft) {
            IEDeviceOverviewButtonItem sampleButton = buttonList[0];
            double widthOfButton = sampleButton.Width, heightOfButton = sampleButton.Height;

            double grid_ButtonAreaWidth = (widthOfButton * numOfColumns) + (btnMargin * (numOfColumns - 1));

            // Animates the grid width from its current rendered width to the width the new column
            // count needs, computed as in the static layout.
            DoubleAnimation widthAni =
                new DoubleAnimation ( grid_buttonArea.ActualWidth, grid_ButtonAreaWidth, TimeSpan.FromSeconds(0.25));
            Storyboard sbWidth = new Storyboard();
            sbWidth.Children.Add(widthAni);
            Storyboard.SetTargetName(widthAni, grid_buttonArea.Name);
            Storyboard.SetTargetProperty(widthAni, new PropertyPath(Canvas.WidthProperty));
            sbWidth.Begin(this);

            // The slide distance is the grid's full current width, and its sign sets the
            // direction: positive shifts outgoing buttons left and starts incoming ones to the
            // right, negative does the opposite.
            double gridCenter = grid_buttonArea.ActualWidth;
            if (animateLeft == false) {
                gridCenter *= -1;
            }

            // Every button currently in the grid slides out, including ones that also belong to
            // the new list; for those, the storyboards started below target the same properties
            // and, under the default Begin handoff, replace these.
            foreach (IEDeviceOverviewButtonItem btn in grid_buttonArea.Children) {
                double btnLeft = btn.Margin.Left, btnLeftFinal = btnLeft - gridCenter;

                Storyboard sbleftAni = new Storyboard();
                ThicknessAnimation thicknessAni =
                    new ThicknessAnimation(new Thickness(btnLeft, btn.Margin.Top, 0, 0), new Thickness(btnLeftFinal, btn.Margin.Top, 0, 0), TimeSpan.FromSeconds(0.25));
                sbleftAni.Children.Add(thicknessAni);
                // Targets are looked up by name in this control's namescope, which is why every
                // button is registered before it is animated.
                Storyboard.SetTargetName(thicknessAni, btn.Name);
                Storyboard.SetTargetProperty(thicknessAni, new PropertyPath(Canvas.MarginProperty));
                sbleftAni.Begin(this);

                DoubleAnimation fadeOutAni =
                    new DoubleAnimation(1, 0, TimeSpan.FromSeconds(0.25));
                sbleftAni = new Storyboard();
                sbleftAni.Children.Add(fadeOutAni);
                Storyboard.SetTargetName(fadeOutAni, btn.Name);
                Storyboard.SetTargetProperty(fadeOutAni, new PropertyPath(Canvas.OpacityProperty));
                sbleftAni.Begin(this);
            }

            int currRow = 0, currCol = 0;
            foreach (IEDeviceOverviewButtonItem newBtn in buttonList) {
                // Buttons already present are reused rather than added twice, and a name is
                // registered only when it is not found, since RegisterName rejects a name already
                // in the scope.
                if (grid_buttonArea.Children.Contains(newBtn) == false) {
                    grid_buttonArea.Children.Add(newBtn);
                }
                if (this.FindName(newBtn.Name) == null) { this.RegisterName(newBtn.Name, newBtn); }

                double leftMargin = (btnMargin + widthOfButton) * currCol;
                // With a 320-wide grid moving left, a button bound for left 110 starts at 430 and
                // slides back to 110.
                double leftWithOffscreen = leftMargin + gridCenter;
                newBtn.Margin = new Thickness(leftWithOffscreen, (btnMargin + heightOfButton) * currRow, 0, 0);
                newBtn.HorizontalAlignment = HorizontalAlignment.Left;
                newBtn.VerticalAlignment = VerticalAlignment.Top;

                Storyboard sblAni = new Storyboard();
                ThicknessAnimation thicknessAni = new ThicknessAnimation(
                    new Thickness(leftWithOffscreen, (btnMargin + heightOfButton) * currRow, 0, 0), new Thickness(leftMargin, (btnMargin + heightOfButton) * currRow, 0, 0), TimeSpan.FromSeconds(0.25));
                sblAni.Children.Add(thicknessAni);
                Storyboard.SetTargetName(thicknessAni, newBtn.Name);
                Storyboard.SetTargetProperty(thicknessAni, new PropertyPath(Canvas.MarginProperty));
                sblAni.Begin(this);

                Storyboard sbAni = new Storyboard();
                DoubleAnimation opacityAni =
                    new DoubleAnimation(0, 1,  TimeSpan.FromSeconds(0.25));
                sbAni.Children.Add(opacityAni);
                Storyboard.SetTargetName(opacityAni, newBtn.Name);
                Storyboard.SetTargetProperty(opacityAni, new PropertyPath(Canvas.OpacityProperty));
                sbAni.Begin(this);

                ++currCol;
                if (currCol == numOfColumns) {
                    currCol = 0;
                    ++currRow;
                }
            }

            // The Timer fires once after 500 ms (a period of -1 disables repeating), after the
            // 0.25 s animations end, and rebuilds the grid statically so buttons outside the new
            // list are removed and all margins are final.
            new Timer((obj) => {
                animateButtonsToViewWithoutAnimation(buttonList, numOfColumns);
            }, null, 500, -1);
        }

        /// <summary>
        /// Used for any switch to or from All: buttons not in the new list drop down by the grid's
        /// height and fade out, buttons that stay glide from their current spot to their new cell,
        /// and buttons not yet in the grid rise from below their cell while fading in. Like the
        /// sideways version, it resets the layout statically after 500 ms.
        /// </summary>
        private void animateButtonsExplode(List<IEDeviceOverviewButtonItem> buttonList, int numOfColumns) {
            IEDeviceOverviewButtonItem sampleButton = buttonList[0];
            double widthOfButton = sampleButton.Width, heightOfButton = sampleButton.Height;

            double grid_ButtonAreaWidth = (widthOfButton * numOfColumns) + (btnMargin * (numOfColumns - 1));

            DoubleAnimation widthAni =
                new DoubleAnimation ( grid_buttonArea.ActualWidth, grid_ButtonAreaWidth, TimeSpan.FromSeconds(0.25));
            Storyboard sbWidth = new Storyboard();
            sbWidth.Children.Add(widthAni);
            Storyboard.SetTargetName(widthAni, grid_buttonArea.Name);
            Storyboard.SetTargetProperty(widthAni, new PropertyPath(Canvas.WidthProperty));
            sbWidth.Begin(this);

            // Vertical offset used both to push outgoing buttons down and to start incoming ones
            // below their target cell.
            double gridCenter = grid_buttonArea.ActualHeight;
            List<IEDeviceOverviewButtonItem> hiddenBtns = new List<IEDeviceOverviewButtonItem>();
            // Collected before the loop below adds any children, so only buttons that were shown
            // and are no longer wanted are animated out.
            foreach (IEDeviceOverviewButtonItem oneBtn in grid_buttonArea.Children) {
                if (buttonList.Contains(oneBtn) == false) {
                    hiddenBtns.Add(oneBtn);
                }
            }
            
            foreach (IEDeviceOverviewButtonItem newBtn in hiddenBtns) {
                double btnTop = newBtn.Margin.Top, btnTopFinal = btnTop + gridCenter;

                Storyboard sbMargin = new Storyboard();
                ThicknessAnimation thicknessAni =
                    new ThicknessAnimation(
                        new Thickness(newBtn.Margin.Left, btnTop, 0, 0), new Thickness(newBtn.Margin.Left, btnTopFinal, 0, 0), TimeSpan.FromSeconds(0.25));
                sbMargin.Children.Add(thicknessAni);
                Storyboard.SetTargetName(thicknessAni, newBtn.Name);
                Storyboard.SetTargetProperty(thicknessAni, new PropertyPath(Canvas.MarginProperty));
                sbMargin.Begin(this);

                Storyboard sbAni = new Storyboard();
                DoubleAnimation opacityAni =
                    new DoubleAnimation(1, 0, TimeSpan.FromSeconds(0.25));
                sbAni.Children.Add(opacityAni);
                Storyboard.SetTargetName(opacityAni, newBtn.Name);
                Storyboard.SetTargetProperty(opacityAni, new PropertyPath(Canvas.OpacityProperty));
                sbAni.Begin(this);
            }

            int currRow = 0, currCol = 0;
            foreach (IEDeviceOverviewButtonItem btn in buttonList) {
                bool isNew = false; 
                if (grid_buttonArea.Children.Contains(btn) == false) {
                    grid_buttonArea.Children.Add(btn);
                    isNew = true;
                }
                if (this.FindName(btn.Name) == null) { this.RegisterName(btn.Name, btn); }

                double leftMargin = (btnMargin + widthOfButton) * currCol;
                double topMargin = (btnMargin + heightOfButton) * currRow;
                // Buttons already in the grid start from wherever they currently are, so a button
                // that stays visible moves straight to its new cell.
                double currLeft = btn.Margin.Left, currTop = btn.Margin.Top;
                double offScreenTopMargin = topMargin + gridCenter;
                // A new button is placed at its final column but one grid height lower, and rises
                // into place.
                if (isNew) {
                    currLeft = leftMargin;
                    currTop = offScreenTopMargin;
                    btn.Margin = new Thickness (currLeft, currTop, 0, 0);
                    btn.HorizontalAlignment = HorizontalAlignment.Left;
                    btn.VerticalAlignment = VerticalAlignment.Top;
                }

                Storyboard sbMargin = new Storyboard();
                ThicknessAnimation thicknessAni = new ThicknessAnimation(
                    new Thickness(currLeft, currTop, 0, 0), new Thickness(leftMargin, topMargin, 0, 0), TimeSpan.FromSeconds(0.25));
                sbMargin.Children.Add(thicknessAni);
                Storyboard.SetTargetName(thicknessAni, btn.Name);
                Storyboard.SetTargetProperty(thicknessAni, new PropertyPath(Canvas.MarginProperty));
                sbMargin.Begin(this);

                // Fades in new buttons and ones left at opacity 0 by an earlier fade-out; a button
                // already visible keeps its opacity.
                if (isNew || btn.Opacity == 0) {
                    Storyboard sbAni = new Storyboard();
                    DoubleAnimation opacityAni =
                        new DoubleAnimation(0, 1, TimeSpan.FromSeconds(0.25));
                    sbAni.Children.Add(opacityAni);
                    Storyboard.SetTargetName(opacityAni, btn.Name);
                    Storyboard.SetTargetProperty(opacityAni, new PropertyPath(Canvas.OpacityProperty));
                    sbAni.Begin(this);
                }

                ++currCol;
                if (currCol == numOfColumns) {
                    currCol = 0;
                    ++currRow;
                }
            }

            new Timer((obj) => {
                animateButtonsToViewWithoutAnimation(buttonList, numOfColumns);
            }, null, 500, -1);
        }

        /// <summary>
        /// Dispatches on the direction to one of the three layout methods; None lays out
        /// immediately with no motion.
        /// </summary>
        private void animateButtonsToView (List<IEDeviceOverviewButtonItem> buttonList, int numOfColumns, IEOverviewButtonAnimationDirection aniDirection) {
            if (aniDirection == IEOverviewButtonAnimationDirection.None) {
                animateButtonsToViewWithoutAnimation(buttonList, numOfColumns);
                return;
            }
            if (aniDirection == IEOverviewButtonAnimationDirection.Left) {
                animateButtonsToViewLeftOrRight(buttonList, numOfColumns, true);
                return;
            }
            if (aniDirection == IEOverviewButtonAnimationDirection.Right) {
                animateButtonsToViewLeftOrRight(buttonList, numOfColumns, false);
                return;
            }

            if (aniDirection == IEOverviewButtonAnimationDirection.Explode) {
                animateButtonsExplode(buttonList, numOfColumns);
                return;
            }

        }
        #endregion

        #region rollOverText
        /// <summary>
        /// Fades a button's rollover text in or out over 0.25 s. On the first show it creates a
        /// wrapping 12-point TextBlock, invisible at first, in grid_rollOverTextArea, stores it on
        /// the button and registers it under the button's name plus "rollOver" so the storyboard
        /// can find it; later shows reuse it. Hiding targets that same name, so it relies on a
        /// label created by an earlier show.
        /// </summary>
        public void displayRolloverTextForButton (IEDeviceOverviewButtonItem dobi, bool willShow) {
            string textLabelName = dobi.Name + "rollOver";
            double startOpacity, endOpacity;
            if (willShow) {
                if (dobi.RolloverLabel == null) {
                    TextBlock newTextBlock = new TextBlock();
                    grid_rollOverTextArea.Children.Add(newTextBlock);
                    newTextBlock.Opacity = 0;
                    newTextBlock.FontSize = 12;
                    newTextBlock.TextWrapping = TextWrapping.Wrap;
                    newTextBlock.Text = dobi.RolloverText;
                    dobi.RolloverLabel = newTextBlock;
                    this.RegisterName(textLabelName, newTextBlock);
                }
                startOpacity = 0; endOpacity = 1;
            } else {
                startOpacity = 1; endOpacity = 0;
            }

            DoubleAnimation opacityAni =
                new DoubleAnimation(startOpacity, endOpacity, TimeSpan.FromSeconds(0.25));
            Storyboard sbAni = new Storyboard();
            sbAni.Children.Add(opacityAni);
            Storyboard.SetTargetName(opacityAni, textLabelName);
            Storyboard.SetTargetProperty(opacityAni, new PropertyPath(Canvas.OpacityProperty));
            sbAni.Begin(this);
        }

        #endregion

        #region initial setup

        /// <summary>
        /// Returns the single cached item for a type, creating it with DeviceOverviewControl on
        /// first request and adding it to buttonList. Reusing one instance per type is what lets
        /// the layout methods recognise a button already in the grid by reference and by its
        /// registered name.
        /// </summary>
        public IEDeviceOverviewButtonItem GetIEDeviceOverviewButtonItem (IEOverViewButtonType btnType) {
            IEDeviceOverviewButtonItem oneBtn = buttonList.Find (x => x.BtnType == btnType);

            if (oneBtn == null) {
                oneBtn = new IEDeviceOverviewButtonItem(btnType, DeviceOverviewControl);
            }
            // Only a newly created item can be missing here, since a found one came from the list.
            if (buttonList.Contains(oneBtn) == false) { buttonList.Add(oneBtn); }

            return oneBtn;
        }


        private void UserControl_Loaded (object sender, RoutedEventArgs e) {
            // Marks the All category as selected once the control has loaded.
            btn_all.IsChecked = true;

        }

        #endregion
    }


}
