using System;

namespace iExplorer
{
	// The item the main window shows (the newer windows follow it through these).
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
				_activeFSI = value;
				ActiveFSIChanged?.Invoke(value, EventArgs.Empty);
			}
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
