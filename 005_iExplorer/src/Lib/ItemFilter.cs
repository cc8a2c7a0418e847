/*
 * Produces a filtered list from an item collection on a background task and publishes it through
 * FilteredItems for binding. Setting Items, or calling StartFilter, cancels any pass still running
 * and starts a new one. The IsUnfilteredDelegate can short-circuit the work and publish all items
 * unchanged. CancelTokenSrc is the state shared between passes: each pass owns its own source, and
 * only the pass that still owns it clears it, so FilterInProgress stays true while the latest pass
 * runs.
 */
using System;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Threading;
using System.Collections.Generic;
using System.Collections;
using System.Linq;

namespace iExplorer.Lib
{
	public class ItemFilter : INotifyPropertyChanged
	{
		#region Properties

		private IEnumerable items;
		public IEnumerable Items 
		{
			get => items;
			set
			{
				if (Equals(this.items, value))
					return;
				this.items = value;
				this.OnItemsChanged();
				this.OnPropertyChanged(nameof(Items));
			}
		}

		private List<object> filteredItems;
		public List<object> FilteredItems
		{
			get => filteredItems;
			set
			{
				if (Equals(this.filteredItems, value))
					return;
				this.filteredItems = value;
				this.OnPropertyChanged(nameof(FilteredItems));
			}
		}

		public bool FilterInProgress
		{
			// True from when a pass creates its token source until that pass ends or the next pass clears it.
			get => CancelTokenSrc != null;
		}

		private CancellationTokenSource cancelTokenSrc;
		public CancellationTokenSource CancelTokenSrc
		{
			get => cancelTokenSrc;
			set
			{
				if (Equals(this.cancelTokenSrc, value))
					return;
				this.cancelTokenSrc = value;
				this.OnPropertyChanged(nameof(FilterInProgress));
				this.OnPropertyChanged(nameof(CancelTokenSrc));
			}
		}

		public ItemFitlerDelegate FilterDelegate { get; }

		public IsUnfitlerDelegate IsUnfilteredDelegate { get; }

		#endregion

		#region Init

		public ItemFilter(ItemFitlerDelegate del, IEnumerable items, IsUnfitlerDelegate unfilteredDel)
		{
			this.IsUnfilteredDelegate = unfilteredDel;
			FilterDelegate = del;
			Items = items;
		}

		#endregion

		#region Apply Filtering
		private void OnItemsChanged() 
		{
			if (this.CancelTokenSrc != null)
			{
				CancelTokenSrc.Cancel();
				this.CancelTokenSrc = null;
			}

			try
			{
				StartFilter();
			}
			catch (Exception e)
			{
				// Exceptions from starting a pass are passed to Snack.QueueMessage instead of
				// escaping the Items setter.
				Snack.QueueMessage(e, true);
			}
		}

		public void StartFilter()
		{
			if (this.CancelTokenSrc != null)
			{
				CancelTokenSrc.Cancel();
				this.CancelTokenSrc = null;
			}
			var items = this.Items?.Cast<object>().ToList();
			// Checked before the null test, so an unfiltered state publishes the item list even
			// when it is null.
			if (IsUnfilteredDelegate?.Invoke() == true)
			{
				this.FilteredItems = items;
				return;
			}
			if (items == null)
			{
				this.FilteredItems = null;
				return;
			}
			// The token source is created before the worker starts, so a later pass can cancel it.
			var cts = new CancellationTokenSource();
			this.CancelTokenSrc = cts;
			new Task(() => 
			{
				Filter(items, cts.Token);
				// Clears the source only if no newer pass replaced it. If pass A is superseded by
				// pass B, A finishing must not mark B's filter as done.
				if (this.CancelTokenSrc == cts)
					this.CancelTokenSrc = null;
			}).Start();
		}

		private void Filter(IEnumerable items, CancellationToken ct) 
		{
			ct.ThrowIfCancellationRequested();
			var filtered = new List<object>();

			var task = Task.Factory.StartNew(() =>
			{
				ct.ThrowIfCancellationRequested();
				if (this.Items != null)
				{
					foreach (var item in this.Items)
					{
						ct.ThrowIfCancellationRequested();
						if (!this.FilterDelegate(item)) continue;
						filtered.Add(item);
					}
				}
			}, ct);

			// Exceptions from the wait, including cancellation, are swallowed, so a canceled or
			// failing pass leaves the previous FilteredItems in place.
			try
			{
				task.Wait();
				ct.ThrowIfCancellationRequested();
				this.FilteredItems = filtered;
			}
			catch { }
		}

		#endregion

		public event PropertyChangedEventHandler PropertyChanged;

		public void OnPropertyChanged(string name)
		{
			this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
		}
	}
}
