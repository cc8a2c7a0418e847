/*
 * Shows a grid of overview buttons for one category at a time, chosen by four toggle buttons. Each
 * click handler checks its toggle, builds that category's button list, picks an animation from the
 * previous and new category, and only then records the new category. The animated paths move and
 * fade buttons by name through storyboards, then a one-shot timer calls the non-animated layout
 * 500 ms later. That layout clears the grid and places the final set at rest. Every button must
 * therefore be registered by name in this control's namescope before a storyboard targets it.
 */
using iExplorer.Main_Window.Special_Views.Device_Overview;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Threading;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEDeviceOverviewButtonManager.xaml
	/// </summary>
	public partial class IEDeviceOverviewButtonManager : UserControl
	{

		/// <summary>
		/// None lays out at once, Left and Right slide old buttons off one side while new ones come
		/// in from the other, and Explode drops old buttons down while new ones rise into place.
		/// </summary>
		private enum IEOverviewButtonAnimationDirection
		{
			None,
			Left,
			Right,
			Explode
		}

		/// <summary>
		/// First showing (old category Unknown) and reselecting the same category give None. Any
		/// change to or from All gives Explode. Otherwise the enum order of the two categories
		/// decides between Left and Right.
		/// </summary>
		private IEDeviceOverviewButtonManager.IEOverviewButtonAnimationDirection directionWithCategoryChange(IEOverviewButtonCategory oldCat, IEOverviewButtonCategory newCat)
		{
			if (oldCat == IEOverviewButtonCategory.Unknown || oldCat == newCat) { return IEDeviceOverviewButtonManager.IEOverviewButtonAnimationDirection.None; }
			if (newCat == IEOverviewButtonCategory.All || oldCat == IEOverviewButtonCategory.All) { return IEDeviceOverviewButtonManager.IEOverviewButtonAnimationDirection.Explode; }
			if (newCat > oldCat) { return IEDeviceOverviewButtonManager.IEOverviewButtonAnimationDirection.Left; }
			return IEDeviceOverviewButtonManager.IEOverviewButtonAnimationDirection.Right;
		}

		/// <summary>
		/// Starts as Unknown so the constructor's initial media click lays the buttons out without
		/// animation.
		/// </summary>
		IEOverviewButtonCategory perviouslySelectedCategory = IEOverviewButtonCategory.Unknown;

		private IEDeviceOverviewControl _parent_deviceOverviewControl;

		/// <summary>
		/// Filled in the constructor; selectToggleBtn walks it to keep exactly one toggle checked.
		/// </summary>
		private List<ToggleButton> allToggleButtons;

		/// <summary>
		/// Clicking an already checked ToggleButton unchecks it, so every toggle is reset here:
		/// only the clicked one ends up checked (gray), and all others are unchecked (light gray).
		/// </summary>
		private void selectToggleBtn(ToggleButton tbSelected)
		{
			foreach(ToggleButton tb in allToggleButtons)
			{
				// Set As Checked
				tb.IsChecked = tbSelected == tb;

				// Handle Color Scheme
				if(tb.IsChecked == true)
				{
					tb.Background = Brushes.Gray;
				}else{
					tb.Background = Brushes.LightGray;
				}
			}


		}


		/// <summary>
		/// Gap in pixels between columns and between rows. The grid width for n columns of width W
		/// is n*W + 10*(n-1); for example 3 columns of 100 give 320.
		/// </summary>
		private const double btnMargin = 10;


		public List<IEDeviceOverviewButtonItem> buttonList = new List<IEDeviceOverviewButtonItem>();

		/// <summary>
		/// InitializeComponent must run before the btn_ fields are read, because they are created
		/// from the XAML.
		/// </summary>
		public IEDeviceOverviewButtonManager(IEDeviceOverviewControl devOverviewCtrl)
		{
			_parent_deviceOverviewControl = devOverviewCtrl;
			InitializeComponent();
			allToggleButtons = new List<ToggleButton>();
			allToggleButtons.Add(this.btn_all);
			allToggleButtons.Add(this.btn_data);
			allToggleButtons.Add(this.btn_fileBrowsing);
			allToggleButtons.Add(this.btn_media);

			//Show Media View By Default
			btn_media_Click(btn_media, null);
		}

		/// <summary>
		/// Walks the button types from Music while their integer value is below 19, keeping each
		/// one whose category matches, or every one for All. The Contains checks in the animation
		/// methods treat an item as already shown only when the same instance is returned here.
		/// </summary>
		private List<IEDeviceOverviewButtonItem> buttonsForCategory(IEOverviewButtonCategory cat)
		{
			List<IEDeviceOverviewButtonItem> buttonsToReturn = new List<IEDeviceOverviewButtonItem>();

			for(IEOverViewButtonType i = IEOverViewButtonType.Music; (int)i < 19; i++)
			{
				if(IEDeviceOverviewButtonItem.ButtonCategoryWithType(i) == cat || cat == IEOverviewButtonCategory.All)
				{
					buttonsToReturn.Add(IEDeviceOverviewButtonItem.GetIEDeviceOverviewButtonItem(i, _parent_deviceOverviewControl, this));
				}
			}

			return buttonsToReturn;
		}

		/// <summary>
		/// Column counts per category are 2 for media, 3 for data and file browsing, and 5 for all.
		/// </summary>
		private void btn_media_Click(object sender, RoutedEventArgs e)
		{
			selectToggleBtn((ToggleButton)sender);
			// The direction must be computed from the old category before
			// perviouslySelectedCategory is overwritten on the next line.
			this.animateButtonsToView(this.buttonsForCategory(IEOverviewButtonCategory.Media),2, this.directionWithCategoryChange(perviouslySelectedCategory,IEOverviewButtonCategory.Media));
			perviouslySelectedCategory = IEOverviewButtonCategory.Media;
		}

		private void btn_data_Click(object sender, RoutedEventArgs e)
		{
			selectToggleBtn((ToggleButton)sender);
			this.animateButtonsToView(this.buttonsForCategory(IEOverviewButtonCategory.Data),3, this.directionWithCategoryChange(perviouslySelectedCategory, IEOverviewButtonCategory.Data));
			perviouslySelectedCategory = IEOverviewButtonCategory.Data;
		}

		private void btn_fileBrowsing_Click(object sender, RoutedEventArgs e)
		{
			selectToggleBtn((ToggleButton)sender);
			this.animateButtonsToView(this.buttonsForCategory(IEOverviewButtonCategory.FileBrowsing),3, this.directionWithCategoryChange(perviouslySelectedCategory, IEOverviewButtonCategory.FileBrowsing));
			perviouslySelectedCategory = IEOverviewButtonCategory.FileBrowsing;
		}

		private void btn_all_Click(object sender, RoutedEventArgs e)
		{
			selectToggleBtn((ToggleButton)sender);
			this.animateButtonsToView(this.buttonsForCategory(IEOverviewButtonCategory.All),5, this.directionWithCategoryChange(perviouslySelectedCategory, IEOverviewButtonCategory.All));
			perviouslySelectedCategory = IEOverviewButtonCategory.All;
		}

	

		/// <summary>
		/// Runs its work through Dispatcher.Invoke because it is also called from the timer thread.
		/// It uses the first button's size for all buttons, so buttonList must not be empty.
		/// </summary>
		private void animateButtonsToViewWithoutAnimation(List<IEDeviceOverviewButtonItem> buttonList, int numOfColumns)
		{
			
			this.Dispatcher.Invoke((Action)(()=>{

				grid_buttonArea.Children.Clear();

				IEDeviceOverviewButtonItem dobiTester = buttonList[0];
				double btnWidth = dobiTester.Width;
				double btnHeight = dobiTester.Height;

				grid_buttonArea.Width = (btnWidth * numOfColumns) + (IEDeviceOverviewButtonManager.btnMargin * (numOfColumns - 1));
				
				// Buttons fill row by row. For example, with 5 columns the eighth button (index 7)
				// lands at col 2, row 1, giving margins 2*(10+W) and 1*(10+H).
				int row = 0;
				int col = 0;

				foreach(IEDeviceOverviewButtonItem dobi in buttonList)
				{
					//add to view hierarchy
					this.grid_buttonArea.Children.Add(dobi);

					//register in namescope (once: the timer after each tab switch lays out buttons already registered)
					if(this.FindName(dobi.Name) == null)
						this.RegisterName(dobi.Name, dobi);

					//update margin
					double marginTemp = (btnMargin + btnWidth) * col;
					dobi.Margin = new Thickness(
						marginTemp,
						(btnMargin + btnHeight) * row,
						0,
						0
						);

					dobi.HorizontalAlignment = System.Windows.HorizontalAlignment.Left;
					dobi.VerticalAlignment = System.Windows.VerticalAlignment.Top;
					// Outgoing buttons were faded to 0, so full opacity is set directly here.
					dobi.Opacity = 1.0;

					col++;

					if(col == numOfColumns)
					{
						col = 0;
						row++;
					}
				
				}

				return;

			}));
			
		}

		/// <summary>
		/// The grid width animates over 0.5 s to the new column count, while every current child
		/// slides by movement and fades out. Each new button is placed movement away from its slot
		/// and then slides into the slot as it fades in.
		/// </summary>
		private void animateButtonsToViewLeftOrRight(List<IEDeviceOverviewButtonItem> buttonList, int numOfColumns, bool animateLeft)
		{
		
			IEDeviceOverviewButtonItem dobiTester = buttonList[0];

			//determine new width of canvas
			double btnWidth = dobiTester.Width;
			double btnHeight = dobiTester.Height;
			double newWidth = btnWidth * numOfColumns + (IEDeviceOverviewButtonManager.btnMargin * (numOfColumns - 1));

			//do animation for grid resizing
			DoubleAnimation dubA = new DoubleAnimation(this.grid_buttonArea.ActualWidth, newWidth, (Duration)TimeSpan.FromSeconds(0.5));
			Storyboard sbA = new Storyboard();
			sbA.Children.Add(dubA);
			Storyboard.SetTargetName(dubA, this.grid_buttonArea.Name);
			Storyboard.SetTargetProperty(dubA, new PropertyPath(FrameworkElement.WidthProperty));
			sbA.Begin(this);

			// Movement is the free space on one side of the button area plus the area's width,
			// which is enough to push a button past the edge. For example, with a bottom region of
			// 800 and an area of 400, movement = 200 + 400 = 600. Left subtracts it from the old
			// margins, and Right negates it.
			double movement = (this.grid_bottomRegion.ActualWidth - this.grid_buttonArea.ActualWidth) / 2.0;
			movement += this.grid_buttonArea.ActualWidth;
			if(!animateLeft) { movement *= -1; }

			
			//Do animation on button out of view
			foreach(IEDeviceOverviewButtonItem dobi in this.grid_buttonArea.Children)
			{
				
				//do animation
				Thickness thick = dobi.Margin;
				double marginL = thick.Left;
				double newMarginL = marginL - movement;

				ThicknessAnimation dubA2 = null;

				Storyboard sbA2 = new Storyboard();

				dubA2 = new ThicknessAnimation(new Thickness(marginL, dobi.Margin.Top, 0, 0), new Thickness(newMarginL, dobi.Margin.Top, 0, 0), (Duration)TimeSpan.FromSeconds(0.5));

				sbA2.Children.Add(dubA2);
				Storyboard.SetTargetName(dubA2, dobi.Name);
				Storyboard.SetTargetProperty(dubA2, new PropertyPath(FrameworkElement.MarginProperty));
				sbA2.Begin(this);

				DoubleAnimation dubA3 = new DoubleAnimation(1.0, 0.0, (Duration)TimeSpan.FromSeconds(0.5));
				sbA = new Storyboard();
				sbA.Children.Add(dubA3);
				Storyboard.SetTargetName(dubA3, dobi.Name);
				Storyboard.SetTargetProperty(dubA3, new PropertyPath(UIElement.OpacityProperty));
				sbA.Begin(this);

			}

			/////////////////////////
			//Add New Buttons
			/////////////////////////
			int row = 0;
			int col = 0;


			foreach(IEDeviceOverviewButtonItem dobi in buttonList)
			{
				//Add if not present
				if(!grid_buttonArea.Children.Contains(dobi))
				{
					grid_buttonArea.Children.Add(dobi);
				}

				//register name if not present
				if(this.FindName(dobi.Name) == null)
				{
					this.RegisterName(dobi.Name, dobi);
				}
				
				//update margin
				double marginLTemp = (btnMargin + btnWidth) * col;
				// The incoming button starts on the opposite side from where old buttons leave.
				// With movement 600 and a slot at 110, it starts at 710 and animates to 110.
				double marginLTempOffset = marginLTemp + movement;
				dobi.Margin = new Thickness(
					marginLTempOffset,
					(btnMargin + btnHeight) * row,
					0,
					0
					);

				dobi.HorizontalAlignment = System.Windows.HorizontalAlignment.Left;
				dobi.VerticalAlignment = System.Windows.VerticalAlignment.Top;

				var storyBoard = new Storyboard();
				var transition = new ThicknessAnimation(new Thickness(marginLTempOffset, (btnMargin + btnHeight) * row, 0, 0), new Thickness(marginLTemp, (btnMargin + btnHeight) * row, 0, 0), (Duration)TimeSpan.FromSeconds(0.5));
				storyBoard.Children.Add(transition);
				Storyboard.SetTargetName(transition, dobi.Name);
				Storyboard.SetTargetProperty(transition, new PropertyPath(FrameworkElement.MarginProperty));
				storyBoard.Begin(this);

				DoubleAnimation dubA2 = new DoubleAnimation(0.0, 1.0, (Duration)TimeSpan.FromSeconds(0.5));
				storyBoard = new Storyboard();
				storyBoard.Children.Add(dubA2);
				Storyboard.SetTargetName(dubA2, dobi.Name);
				Storyboard.SetTargetProperty(dubA2, new PropertyPath(UIElement.OpacityProperty));
				storyBoard.Begin(this);

				col++;

				if(col == numOfColumns)
				{
					col = 0;
					row++;
				}
			
			}

			//add to timer
			Timer clearOldAndFinalizeMarginsTimer = new Timer((Object obj)=>{
				this.animateButtonsToViewWithoutAnimation(buttonList, numOfColumns);
			}, null, 500, -1);
		
		}

		/// <summary>
		/// Only buttons not in the new list are dropped away; buttons that stay animate from their
		/// current margin to their new slot. New buttons start one grid height below their slot.
		/// </summary>
		private void animateButtonsExplode(List<IEDeviceOverviewButtonItem> buttonList, int numOfColumns)
		{
			
			IEDeviceOverviewButtonItem dobiTester = buttonList[0];

			//determine new width of canvas
			double btnWidth = dobiTester.Width;
			double btnHeight = dobiTester.Height;
			double newWidth = btnWidth * numOfColumns + (IEDeviceOverviewButtonManager.btnMargin * (numOfColumns - 1));

			//do animation
			DoubleAnimation dubA = new DoubleAnimation(this.grid_buttonArea.ActualWidth, newWidth, (Duration)TimeSpan.FromSeconds(0.5));
			Storyboard sbA = new Storyboard();
			sbA.Children.Add(dubA);
			Storyboard.SetTargetName(dubA, this.grid_buttonArea.Name);
			Storyboard.SetTargetProperty(dubA, new PropertyPath(FrameworkElement.WidthProperty));
			sbA.Begin(this);

			// Read once, before the width animation has progressed, and used as the vertical
			// distance for both leaving and arriving buttons.
			double resizedHeight = this.grid_buttonArea.ActualHeight;

			//reset old
			List<IEDeviceOverviewButtonItem> newButtons = new List<IEDeviceOverviewButtonItem>();
			List<IEDeviceOverviewButtonItem> oldButtons = new List<IEDeviceOverviewButtonItem>();
			
			/////////////////////////
			//Remove Unused Buttons
			/////////////////////////
			foreach(IEDeviceOverviewButtonItem dobi in this.grid_buttonArea.Children)
			{
				if(!buttonList.Contains(dobi)) { oldButtons.Add(dobi); }
			}

			foreach(IEDeviceOverviewButtonItem dobi in buttonList)
			{
				if(!this.grid_buttonArea.Children.Contains(dobi)) { newButtons.Add(dobi); }
			}

			//Do animation on button out of view
			foreach(IEDeviceOverviewButtonItem dobi in oldButtons)
			{
				
				//do animation
				Thickness thick = dobi.Margin;
				double marginT = thick.Top;
				// Adding the grid's height to the top margin pushes the button below the visible
				// area while it fades.
				double newMarginT = marginT + resizedHeight;

				ThicknessAnimation dubA2 = null;

				Storyboard sbA2 = new Storyboard();

				dubA2 = new ThicknessAnimation(new Thickness(dobi.Margin.Left, marginT, 0, 0), new Thickness(dobi.Margin.Left, newMarginT, 0, 0), (Duration)TimeSpan.FromSeconds(0.5));

				sbA2.Children.Add(dubA2);
				Storyboard.SetTargetName(dubA2, dobi.Name);
				Storyboard.SetTargetProperty(dubA2, new PropertyPath(FrameworkElement.MarginProperty));
				sbA2.Begin(this);

				DoubleAnimation dubA3 = new DoubleAnimation(1.0, 0.0, (Duration)TimeSpan.FromSeconds(0.5));
				sbA = new Storyboard();
				sbA.Children.Add(dubA3);
				Storyboard.SetTargetName(dubA3, dobi.Name);
				Storyboard.SetTargetProperty(dubA3, new PropertyPath(UIElement.OpacityProperty));
				sbA.Begin(this);

			}

			/////////////////////////
			//Add New Buttons
			/////////////////////////
			int row = 0;
			int col = 0;

			foreach(IEDeviceOverviewButtonItem dobi in buttonList)
			{
				bool newButton = false;
				//Add if not present
				if(!grid_buttonArea.Children.Contains(dobi))
				{
					grid_buttonArea.Children.Add(dobi);
					newButton = true;
				}

				//register name if not present
				if(this.FindName(dobi.Name) == null)
				{
					this.RegisterName(dobi.Name, dobi);
				}
				
				//update margin
				double marginLTemp = (btnMargin + btnWidth) * col;
				double marginTTemp = (btnMargin + btnHeight) * row;

				// Kept buttons start from their current margin, so they only shift between slots.
				double marginLTempOffset = dobi.Margin.Left;
				double marginTTempOffset = dobi.Margin.Top;
				
				if(newButton)
				{
					marginLTempOffset = marginLTemp;
					// For example, with a grid height of 300, a new button for row 1 with H = 100
					// starts at top 110 + 300 = 410 and rises to 110.
					marginTTempOffset = marginTTemp + resizedHeight;

					dobi.Margin = new Thickness(
						marginLTempOffset,
						marginTTempOffset,
						0,
						0
						);

					dobi.HorizontalAlignment = System.Windows.HorizontalAlignment.Left;
					dobi.VerticalAlignment = System.Windows.VerticalAlignment.Top;
				}

				var storyBoard = new Storyboard();
				var transition = new ThicknessAnimation(new Thickness(marginLTempOffset, marginTTempOffset, 0, 0), new Thickness(marginLTemp, marginTTemp, 0, 0), (Duration)TimeSpan.FromSeconds(0.5));
				storyBoard.Children.Add(transition);
				Storyboard.SetTargetName(transition, dobi.Name);
				Storyboard.SetTargetProperty(transition, new PropertyPath(FrameworkElement.MarginProperty));
				storyBoard.Begin(this);

				// Kept buttons already at full opacity are not faded again, but a kept button left
				// at 0 fades back in.
				if(newButton || dobi.Opacity == 0)
				{
					DoubleAnimation dubA2 = new DoubleAnimation(0.0, 1.0, (Duration)TimeSpan.FromSeconds(0.5));
					storyBoard = new Storyboard();
					storyBoard.Children.Add(dubA2);
					Storyboard.SetTargetName(dubA2, dobi.Name);
					Storyboard.SetTargetProperty(dubA2, new PropertyPath(UIElement.OpacityProperty));
					storyBoard.Begin(this);
				}

				col++;

				if(col == numOfColumns)
				{
					col = 0;
					row++;
				}
			
			}

			//add to timer
			Timer clearOldAndFinalizeMarginsTimer = new Timer((Object obj)=>{
				this.animateButtonsToViewWithoutAnimation(buttonList, numOfColumns);
			}, null, 500, -1);
		}


		/// <summary>
		/// The caller supplies the direction from directionWithCategoryChange; each case hands the
		/// same list and column count to the matching layout method.
		/// </summary>
		private void animateButtonsToView(List<IEDeviceOverviewButtonItem> buttonList, int numOfColumns, IEDeviceOverviewButtonManager.IEOverviewButtonAnimationDirection aniDirection)
		{

			switch(aniDirection)
			{
				case IEOverviewButtonAnimationDirection.None:
					this.animateButtonsToViewWithoutAnimation(buttonList, numOfColumns);
				break;

				case IEOverviewButtonAnimationDirection.Left:
					this.animateButtonsToViewLeftOrRight(buttonList, numOfColumns, true);
				break;

				case IEOverviewButtonAnimationDirection.Right:
					this.animateButtonsToViewLeftOrRight(buttonList, numOfColumns, false);
				break;

				case IEOverviewButtonAnimationDirection.Explode:
					this.animateButtonsExplode(buttonList, numOfColumns);
				break;
			
			}

			
		}

		/*
		 * Rollover
		 */

		public void displayRolloverTextForButton(IEDeviceOverviewButtonItem dobi, bool willShow)
		{
			//create name
			String rolloverName = dobi.Name + "rollOver";

			// Showing fades from 0 to 1, and hiding fades from 1 to 0, over 0.3 s.
			double opacStart, opacEnd;
			
			if(willShow)
			{
				// The label is built once per button and kept on RolloverLabel, then reused on
				// later hovers. It starts at opacity 0 so the fade-in does not flash.
				if(dobi.RolloverLabel == null)
				{
					TextBlock textBlock = new TextBlock();
					this.grid_rollOverTextArea.Children.Add(textBlock);
					textBlock.Opacity = 0.0;
					textBlock.TextAlignment = TextAlignment.Center;
					textBlock.FontSize = 14;
					textBlock.TextWrapping = TextWrapping.Wrap;
					textBlock.MaxWidth = 630;
					textBlock.Text = dobi.RolloverText;
					dobi.RolloverLabel = textBlock;
					// The name is the button's name plus "rollOver"; the storyboard below targets
					// the text block through this name.
					this.RegisterName(rolloverName, textBlock);
				}
				opacStart = 0.0;
				opacEnd = 1.0;
			}else{
				opacStart = 1.0;
				opacEnd = 0.0;
			}

			// The label is never removed from grid_rollOverTextArea; hiding only animates its
			// opacity back to 0.
			DoubleAnimation dubA2 = new DoubleAnimation(opacStart, opacEnd, (Duration)TimeSpan.FromSeconds(0.3));
			Storyboard sbA2 = new Storyboard();
			sbA2.Children.Add(dubA2);
			Storyboard.SetTargetName(dubA2, rolloverName);
			Storyboard.SetTargetProperty(dubA2, new PropertyPath(UIElement.OpacityProperty));
			sbA2.Begin(this);
		}



	}
}
