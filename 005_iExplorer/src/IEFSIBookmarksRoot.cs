/*
 * Lists the device's saved bookmarks from IEBookmarks as children of this node. The children are
 * rebuilt whenever IEBookmarks raises BookmarksChanged. Adding or removing a child edits the saved
 * bookmarks rather than the tree, and items dropped from device or backup paths become bookmarks.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using iExplorer.Utilities.Alert;
using JetBrains.Annotations;


namespace iExplorer
{
    public class IEFSIBookmarksRoot : FileSystemItem
    {
        public IEFSIBookmarksRoot([NotNull] IEDeviceRootFSI devRootFSI) : base(devRootFSI, FSItemType.AddressBookRoot, null, "Bookmarks", true)
        {
			IEBookmarks.BookmarksChanged += IEBookmarks_BookmarksChanged;
        }


        private void IEBookmarks_BookmarksChanged(object sender, System.EventArgs e)
		{
            RefreshChildren();
		}


        public override NavbarIconType NavbarIcon => NavbarIconType.Bookmark;
        public override bool IsReadOnly => false;
		internal override List<FileSystemItem> _RefreshChildren()
		{
			return IEBookmarks.SavedDeviceBookmarks
				.Select(x =>
				{
					// Each saved bookmark is resolved relative to the parent device's display
					// path. A path that no longer resolves returns null here instead of a bookmark
					// node.
					var fsi = FileSystemItemWithDisplayPath(ParentNode.DisplayPath.UriCombine(x));
					if (fsi == null)
						return null;

					return new IEBookmarkFSI(this, fsi);
				})
				.Compact()
				.Cast<FileSystemItem>()
				.ToList();
		}
		public override void AddChildNode(FileSystemItem thisChild)
		{
			IEBookmarks.AddDeviceBookmark(thisChild);
			// The node is expanded so the newly added bookmark is visible in the navigation bar.
			IsExpandedInNavbar = true;
		}
		public override void RemoveChildNode(FileSystemItem thisChild)
		{
			IEBookmarks.RemoveDeviceBookmark(thisChild);
		}

		public override bool AcceptsDrop => true;
		public override IETransferActionType GetTransferActionTypeWithFSI(FileSystemItem fsi, bool wantsCopy)
		{
			// Only device paths and device backup paths can be bookmarked. Dropping any other item
			// does nothing.
			if (!fsi.FSIType.In(FSItemType.DevicePath, FSItemType.DeviceBackupPath))
				return IETransferActionType.Nothing;

			return IETransferActionType.CreateBookmark;
		}

        public static async void mi_RestoreDefaultBookmarks_Click(object sender, RoutedEventArgs e)
		{
			var res = await new Alert()
			{
				Title = "Restore Default Bookmarks?",
				Text = "Are you sure you want to restore all the bookmarks to the default settings? This action cannot be undone.",
				ShowCancelButton = true
			}.ShowAsync();

			// Only the confirm button restores the defaults. Cancel leaves the bookmarks
			// unchanged.
			if (res == Alert.Result.ConfirmButton)
			{
				IEBookmarks.RestoreDefaultBookmarks();
			}
		}

		public override bool HandlesContextMenu_ToggleBookmark => false;
	}
}
