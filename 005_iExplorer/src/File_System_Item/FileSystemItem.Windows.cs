using System;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace iExplorer
{
	// What the windows use of the items: the item the main window shows (the views follow it),
	// back and forward through the items shown, the bookmark toggle and the load-error content.
	public abstract partial class FileSystemItem
	{
		static FileSystemItem _activeFSI;

		/// <summary>
		/// Raised with the new active item as sender.
		/// </summary>
		public static event EventHandler ActiveFSIChanged;

		/// <summary>
		/// Raised with the active item as sender when its children change.
		/// </summary>
		public static event EventHandler ActiveFSIChildrenChanged;

		public static FileSystemItem ActiveFSI
		{
			get => _activeFSI;
			set
			{
				if (_activeFSI == value) return;
				if (!_movingInHistory && _activeFSI != null)
				{
					BackHistory.Push(_activeFSI);
					ForwardHistory.Clear();
				}
				if (_activeFSI?.Children != null) _activeFSI.Children.CollectionChanged -= ActiveChildren_CollectionChanged;
				_activeFSI = value;
				if (_activeFSI?.Children != null) _activeFSI.Children.CollectionChanged += ActiveChildren_CollectionChanged;
				ActiveFSIChanged?.Invoke(value, EventArgs.Empty);
			}
		}

		static readonly Stack<FileSystemItem> BackHistory = new Stack<FileSystemItem>();
		static readonly Stack<FileSystemItem> ForwardHistory = new Stack<FileSystemItem>();
		static bool _movingInHistory;

		/// <summary>
		/// Shows the item shown before the active one (nothing when there is none).
		/// </summary>
		public static void MoveBackInHistory() => MoveInHistory(BackHistory, ForwardHistory);

		/// <summary>
		/// Shows again the item left by MoveBackInHistory.
		/// </summary>
		public static void MoveForwardInHistory() => MoveInHistory(ForwardHistory, BackHistory);

		static void MoveInHistory(Stack<FileSystemItem> from, Stack<FileSystemItem> to)
		{
			if (from.Count == 0) return;
			if (_activeFSI != null) to.Push(_activeFSI);
			_movingInHistory = true;
			try { ActiveFSI = from.Pop(); }
			finally { _movingInHistory = false; }
		}

		public virtual bool HandlesContextMenu_ToggleBookmark => HandlesContextMenu_AddBookmark;

		/// <summary>
		/// True when toggling adds a bookmark: the item is not among the saved bookmarks.
		/// </summary>
		public virtual bool ToggleBookmarkWillAdd => FSIType == FSItemType.LocalPath
			? !IEBookmarks.SavedLocalBookmarks.Contains(FullPath)
			: !IEBookmarks.SavedDeviceBookmarks.Contains(PathFromDeviceRoot);

		public void Action_ToggleBookmark()
		{
			if (!HandlesContextMenu_ToggleBookmark) return;
			if (ToggleBookmarkWillAdd)
				Action_AddBookmark();
			else if (FSIType != FSItemType.LocalPath)
				IEBookmarks.RemoveDeviceBookmark(this);
			else
			{
				var bookmarks = IEBookmarks.SavedLocalBookmarks;
				bookmarks.Remove(FullPath);
				IEBookmarks.SavedLocalBookmarks = bookmarks;
			}
			NotifyPropertyChanged(nameof(ToggleBookmarkWillAdd));
		}

		static void ActiveChildren_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
			=> ActiveFSIChildrenChanged?.Invoke(_activeFSI, EventArgs.Empty);

		/// <summary>
		/// What the explorer list shows when this item's children could not be loaded; none by default.
		/// </summary>
		public virtual ErrorDisplayContent LoadErrorDisplayContent => null;

		/// <summary>
		/// Tells the views that the active item's children were reloaded.
		/// </summary>
		public static void OnActiveFSIChildrenChanged(FileSystemItem fsi)
		{
			if (fsi != null && fsi == _activeFSI)
				ActiveFSIChildrenChanged?.Invoke(fsi, EventArgs.Empty);
		}
	}
}
