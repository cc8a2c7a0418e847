using System.Collections.Generic;
using System.Linq;

// ReSharper disable once CheckNamespace
namespace iExplorer
{
	/// <summary>
	/// The "Computer" node. Its children are the saved local bookmarks, each one a root IELocalFSI.
	/// </summary>
	public class IELocalRootFSI : FileSystemItem
	{
		/// <summary>
		/// Holds the most recently constructed instance.
		/// </summary>
		public static IELocalRootFSI SharedInstance;
		public IELocalRootFSI(FileSystemItem parent) : base(parent, FSItemType.LocalRoot, true)
		{
			SharedInstance = this;
			setupAsFileOrFolder(isDirectory:true);
			_displayName = "Computer";
			// Lists a folder bookmarked from the menus or by a drop (nothing listed it until the next start).
			IEBookmarks.BookmarksChanged += (s, e) => RefreshChildren();
		}

		internal override List<FileSystemItem> _RefreshChildren()
		{
			return IEBookmarks.SavedLocalBookmarks.Select(x => new IELocalFSI(this, x, true)).Cast<FileSystemItem>().ToList();
		}

		public override NavbarIconType NavbarIcon => NavbarIconType.InternalDisk;

		/// <summary>
		/// Adding a child saves a bookmark instead of inserting the node. The children are rebuilt
		/// from the bookmarks.
		/// </summary>
		public override void AddChildNode(FileSystemItem thisChild)
		{
			IEBookmarks.AddLocalBookmark(thisChild.FullPath);
			IsExpandedInNavbar = true; // Forces full refresh
		}

		#region Drag and Drop

		public override bool AcceptsDrop => true;

		public override IETransferActionType GetTransferActionTypeWithFSI(FileSystemItem fsi, bool wantsCopy)
		{
			// Only local paths can be bookmarked here
			return fsi.FSIType != FSItemType.LocalPath ? IETransferActionType.Nothing : IETransferActionType.CreateBookmark;
		}

		#endregion
	}
}
