/*
 * Shows a data grid of actions gathered from IEAction.ActionHistory, together with each action's
 * sub-actions, in one static list shared by every instance. UpdateAllInstances first merges new
 * actions into that list, then asks each registered control to refresh. Each refresh is queued on
 * the control's dispatcher: it binds the grid to the list on the first run and calls Items.Refresh
 * afterwards. Because the source is a plain List, that refresh is what makes new entries appear.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Animation;
using iExplorer.Actions;
using Selmelin;

namespace iExplorer
{
	// Display Transfer Details from IEActions
	public partial class IETransferDetailsControl : UserControl
	{
		#region data

		#region all child TransferDetialsControls stuff
		static List<IETransferDetailsControl> _allInstances = new List<IETransferDetailsControl>();
		#endregion



		#region CompleteActionList data

		/// <summary>
		/// Entries are only appended here: each history action, followed by its sub-actions, the
		/// first time they are seen.
		/// </summary>
		static List<IEAction> CompleteActionList = new List<IEAction>();

		readonly IEMainControl _ParentControl;
		#endregion

		#endregion
		private Storyboard _revealTransferDetailsStoryboard;
		private Storyboard _hideTransferDetailsStoryboard;

		#region constructors
		public IETransferDetailsControl(IEMainControl parentControl)
		{
			_ParentControl = parentControl;

			this.InitializeComponent();

			// NaN lets each row size to its content.
			iEActionDataGrid.RowHeight = Double.NaN;


			lock (_allInstances)
			{
				_allInstances.Add(this);
			}

			// Binds the grid at once, so it shows whatever the shared list already holds.
			this.Update();
		}
		#endregion



		public void Update()
		{
			this.Dispatcher.BeginInvoke(new Action(delegate()
			{
				// The source stays the same list object after binding, so later updates only need
				// Items.Refresh.
				if (iEActionDataGrid.ItemsSource == null)
				{
					lock (CompleteActionList)
						iEActionDataGrid.ItemsSource = CompleteActionList;
				}
				else
				{
					lock (CompleteActionList)
						iEActionDataGrid.Items.Refresh();
				}
			}));
		}

		private static void updateCompleteActionList()
		{
			if (CompleteActionList != null)
			{
				lock (CompleteActionList)
				{
					// The locks are taken in this order: CompleteActionList, then ActionHistory.
					lock (IEAction.ActionHistory)
					{
						for (int i = 0; i < IEAction.ActionHistory.Count; i++)
						{
							IEAction obj = IEAction.ActionHistory[i];
							// Contains keeps the list free of duplicates. For example, with the
							// list at [A,a1] and a history of [A(a1),B(b1)], only B and b1 are
							// appended.
							if (!CompleteActionList.Contains(obj))
							{
								CompleteActionList.Add(obj);
							}
							foreach (IEAction subAction in obj.SubActions)
							{
								if (!CompleteActionList.Contains(subAction))
								{
									CompleteActionList.Add(subAction);
								}
							}
						}
					}
				}
			}
		}

		// This should make sure that any client UI that is presenting the CompleteActionList is updated.
		public static void UpdateAllInstances()
		{
			// The merge runs first so the queued grid refreshes see the new entries.
			updateCompleteActionList();

			if (_allInstances != null)
			{
				lock (_allInstances)
				{
				foreach (IETransferDetailsControl tdc in _allInstances)
				{
					tdc.Update();
				}
				}
			}
		}
	}
}
