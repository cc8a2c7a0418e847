/*
 * Shows the top status item's text, progress and a cancel button in every bottom bar on screen.
 * Each constructed control adds itself to a shared static list and subscribes UpdateUI to
 * MPStatusManager.StatusUpdated. UpdateUI then queues a refresh on each control's own dispatcher,
 * and that refresh reads MPStatusManager's top item text, its progress and whether any item can be
 * cancelled. SetCancelButtonIsVisible sets a per-control flag that keeps the cancel button visible
 * even when no status item is cancelable, and pressing cancel clears that flag. Cancel handlers
 * are added to or removed from all registered controls at once.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using iExplorer.Actions;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using Selmelin;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEBottomBarControl.xaml
	/// </summary>
	public partial class IEBottomBarControl : UserControl
	{
		// MainWindow accessor
		public IEMainWindow MainWindow;

		#region constructors
		public IEBottomBarControl()
		{
			this.InitializeComponent();
            // Both start out hidden and are only shown by a later UpdateUI or
            // SetCancelButtonIsVisible call.
            btn_Cancel.Visibility = Visibility.Collapsed;
            pb_top.Visibility = Visibility.Collapsed;
			// UpdateUI enumerates this list under the same lock, possibly from whichever thread
			// raised StatusUpdated.
			lock (_allInstances)
			{
				_allInstances.Add(this);
			}

			this.lbl_busyStatus.Content = "";

			MPStatusManager.StatusUpdated += UpdateUI;
		}
		#endregion
		/// <summary>
		/// Tell all instances of this class to update
		/// </summary>
        public static void UpdateUI()
        {
			lock (_allInstances)
			{
				foreach (var bbc in _allInstances)
				{
					// capture variable for closure by ref
					var bbc_local = bbc;

					// Control properties must be set on the control's own thread, so the work is
					// queued without waiting. The top item is read when the delegate runs, not
					// when it is queued.
					bbc_local.Dispatcher.BeginInvoke(new BusyStatusUpdateDelegate(delegate()
						{
							string workingText = MPStatusManager.GetTopItemText();
							Visibility workingVisibility = Visibility.Visible;
							// A null text means there is no status item. The label is cleared and
							// the bar is hidden; Hidden still reserves its layout space, unlike
							// Collapsed.
							if (workingText == null)
							{
								workingText = "";
								workingVisibility = Visibility.Hidden;
							}
							
							bbc_local.lbl_busyStatus.Content = workingText;
							bbc_local.pb_top.Visibility = workingVisibility;

							bbc_local.pb_top.Maximum = 100;
							bbc_local.pb_top.Minimum = 0;

							double? prog = MPStatusManager.GetTopItemProgress();
							// For example, a progress of 0.42 gives a determinate bar at 42. A
							// progress of 0.0, 1.0 or null falls to the indeterminate animation
							// instead.
							if (prog.HasValue && prog.HasValue && prog.Value > 0.0 && prog.Value < 1.0)
							{
								bbc_local.pb_top.IsIndeterminate = false;
								bbc_local.pb_top.Value = prog.Value * 100.0;
							}
							else
							{
								bbc_local.pb_top.IsIndeterminate = true;
								bbc_local.pb_top.Value = 1.0;
							}

							bool areAnyStatusItemsCancelable = MPStatusManager.HasAnyCancelableItems();

							// The flag set by SetCancelButtonIsVisible keeps the button shown even
							// when no status item is cancelable.
							bbc_local.btn_Cancel.Visibility = (areAnyStatusItemsCancelable || bbc_local._wasToldToAllowCancel) ? Visibility.Visible : Visibility.Collapsed;
						}));
				}
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            this.lbl_busyStatus.Content = "";
        }

        private void btn_toggleTransferDetails_Click(object sender, RoutedEventArgs e)
        {
            this.MainWindow.iEMainControl1.ToggleTransferDetailsControl();
        }

		private void btn_Cancel_Click(object sender, RoutedEventArgs e)
		{
			// Actions are cancelled, then status items, then listeners are told. Only this
			// control's button is collapsed here; the other bars follow on their next update.
			IEAction.cancelAll();
            Selmelin.MPStatusManager.CancelAllItems(true);
			OnClickedCancel(new EventArgs());
			_wasToldToAllowCancel = false;

			btn_Cancel.Visibility = Visibility.Collapsed;
		}
		
        /// <summary>
        /// Shared by all bottom bars so the static methods can reach each one.
        /// </summary>
        private static List<IEBottomBarControl> _allInstances = new List<IEBottomBarControl>();

        private delegate void BusyStatusUpdateDelegate();

        public static void SetCancelButtonIsVisible(bool isVisible)
        {
            // Read once on the calling thread, before any of the queued updates run.
            bool areAnyStatusItemsCancelable = MPStatusManager.HasAnyCancelableItems();

            foreach (var bbc in _allInstances)
            {
                var bbc_local = bbc;

                bbc_local.Dispatcher.BeginInvoke(new BusyStatusUpdateDelegate(delegate()
                {
                    bbc_local._wasToldToAllowCancel = isVisible;
                    if (isVisible || areAnyStatusItemsCancelable)
                        bbc_local.btn_Cancel.Visibility = Visibility.Visible;
                    else
                        bbc_local.btn_Cancel.Visibility = Visibility.Collapsed;
                }));
            }
        }

		// Hook in a few events for other classes to use

		bool _wasToldToAllowCancel = false;

		public event EventHandler ClickedCancel;
		protected void OnClickedCancel(EventArgs e)
		{
			if (ClickedCancel != null)
			{
				ClickedCancel(this, e);
			}
		}


		/// <summary>
		/// Only controls that already exist get the handler; a bar created later does not receive
		/// it.
		/// </summary>
		public static void AddClickedCancelHandler(EventHandler handler)
		{
			foreach (IEBottomBarControl bbc in _allInstances)
				bbc.ClickedCancel += handler;
		}


		public static void RemoveClickedCancelHandler(EventHandler handler)
		{
			foreach (IEBottomBarControl bbc in _allInstances)
				bbc.ClickedCancel -= handler;
		}
	}
}
