using System;
using System.Collections.Generic;

namespace iExplorer
{
	// What the windows use of the items: the item the main window shows (the views follow it),
	// back and forward through the items shown, the bookmark toggle and the load-error content
	// (the items say whether they take a bookmark and whether toggling adds one).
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
				_activeFSI = value;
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

		/// <summary>
		/// Whether the explorer list offers the photo export buttons (photos, albums and photos).
		/// </summary>
		public virtual bool ShowsPhotosExportBar
			=> FSIType == FSItemType.PhotosRoot || FSIType == FSItemType.PhotoAlbum || FSIType == FSItemType.Photo;

		/// <summary>
		/// What the preview shows of the item: its image (a new element each time, as the preview
		/// places it in more than one spot).
		/// </summary>
		public virtual System.Windows.UIElement DisplayElement
			=> new System.Windows.Controls.Image { Source = DisplayImage, Stretch = System.Windows.Media.Stretch.Uniform };

		/// <summary>
		/// The explorer list's Mount item: mounts the item as a disk, or unmounts it when mounted.
		/// </summary>
		public void ToggleMoutedDisk()
		{
			if (ToggleMountWillMount == true)
				DiskMount.MountFSI(this);
			else if (ToggleMountWillMount == false)
				DiskMount.UnmountFSI(this);
		}

		/// <summary>
		/// What the explorer list shows when this item's children could not be loaded; none by default.
		/// </summary>
		public virtual ErrorDisplayContent LoadErrorDisplayContent => null;

		/// <summary>
		/// Tells the views that the active item's children were reloaded (OnChildrenChanged calls it).
		/// </summary>
		public static void OnActiveFSIChildrenChanged(FileSystemItem fsi)
		{
			if (fsi != null && fsi == _activeFSI)
				ActiveFSIChildrenChanged?.Invoke(fsi, EventArgs.Empty);
		}
	}
}
