/*
 * Builds the Books entry under a device root from two property lists: Books/Books.plist and
 * Books/Purchases/Purchases.plist. A refresh waits for the media folder's listing, resolves and
 * loads the Books folder, loads its Purchases subfolder, and caches each plist locally. Each
 * "Books" array element is reduced to its Name, Path and Artist strings and wrapped in an
 * IEBookFSI, which is tied to the folder it was listed in. Entries whose HasFSI is false are
 * dropped, and local books come before purchases in the result.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using iExplorer.PlistCS;
using iExplorer.Utilities;
using System.Timers;

namespace iExplorer
{
    public partial class IEBooksAccessFSI : FileSystemItem
    {
        private bool _waitingOnPathFSIs;
        private IEDevicePathFSI _booksRootFolder;

        public IEBooksAccessFSI(IEDeviceRootFSI parentFSI) :
            base(parentFSI, FSItemType.BooksAccess, "Books", "Books", true)
        {
        }
       

        private IEDevicePathFSI BooksRootFolder
        {
            get
            {
                // The folder is resolved only once the parent's children report Loaded; until then
                // the getter returns null. After the first success the cached folder is reused for
                // good.
                if (_booksRootFolder == null && 
                    ParentNode.ChildrenLoadingStatus == IEFSIChildrenLoadingStatus.Loaded)
                {
                    IEDeviceRootFSI getter = (IEDeviceRootFSI) ParentNode;
                    _booksRootFolder = (IEDevicePathFSI) getter.FSIMedia.ChildWithPath("Books");
                    // The folder's own children are loaded synchronously, so the ChildWithPath
                    // lookups made during refresh can find Purchases and Books.plist.
                    _booksRootFolder.LoadChildrenTask?.StartAndWait(false);
                }
                return _booksRootFolder;
            }
        }

        private void ThreadedRefresh()
        {
            RefreshChildren();
        }

        internal override List<FileSystemItem> _RefreshChildren()
        {
            ((IEDeviceRootFSI) ParentNode).FSIMedia.LoadChildrenTask.StartAndWait(false);
            _waitingOnPathFSIs = false;

            List<Dictionary<string, string>> booksToParse = null;
            List<Dictionary<string, string>> purchasesToParse = null;

            // A missing or differently typed Purchases entry gives null. Every later use of
            // purchasesFolder is null-conditional, so purchases then add nothing.
            IEDevicePathFSI purchasesFolder = BooksRootFolder.ChildWithPath("Purchases") as IEDevicePathFSI;
            purchasesFolder?.LoadChildrenTask?.StartAndWait(false);

            IEDevicePathFSI localBooksFSI = BooksRootFolder.ChildWithPath("Books.plist") as IEDevicePathFSI;
            // Wait blocks until the local copy exists. A null CachedFilePath afterwards means no
            // local file, and that source is skipped.
            localBooksFSI?.CacheFile()?.Wait();
            if (localBooksFSI != null && localBooksFSI.CachedFilePath != null)
            {
                booksToParse = ParseDictAtPath(localBooksFSI.CachedFilePath);
            }

            IEDevicePathFSI purchasedBooksFSI = purchasesFolder?.ChildWithPath("Purchases.plist") as IEDevicePathFSI;
            purchasedBooksFSI?.CacheFile()?.Wait();
            if (purchasedBooksFSI != null && purchasedBooksFSI.CachedFilePath != null)
            {
                purchasesToParse = ParseDictAtPath(purchasedBooksFSI.CachedFilePath);
            }

            // A null parse result gives an empty list. For example, three plist entries where one
            // wraps with HasFSI false give two children.
            List<IEBookFSI> fsis = booksToParse?.Select(x => new IEBookFSI(this, BooksRootFolder, x)).Where(x => x.HasFSI)
                                                .ToList() ?? new List<IEBookFSI>();
            // Purchased books are appended after the local ones and resolved against the Purchases
            // folder instead of the Books root.
            fsis.AddRange(purchasesToParse?.Select(x => new IEBookFSI(this, purchasesFolder, x)).Where(x => x.HasFSI) ?? new List<IEBookFSI>());


            // The result is never null; it is empty when neither plist yields books.
            return fsis.Cast<FileSystemItem>().ToList();
        }

        

        public override IEControlViewType ControlViewType => IEControlViewType.Explorer;

        public override string MountedRelativePath => DisplayName;

        public override bool IsMountable => true;

        public override NavbarIconType NavbarIcon => NavbarIconType.Book;

        public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.Explorer;

        /// <summary>
        /// Returns null when the file's root is not a dictionary. The "Books" key must exist,
        /// because the dictionary indexer throws otherwise. A non-array value or an empty array
        /// gives an empty list.
        /// </summary>
        private List<Dictionary<string, string>> ParseDictAtPath(String localPath)
        {
            List<Dictionary<string, string>> temp = new List<Dictionary<string, string>>();

            Dictionary<string, object> plist =
                Plist.readPlist(localPath) as Dictionary<string, object>;
            if (plist == null)
            {
                return null;
            }
            List<object> books = plist["Books"] as List<object>;
            if (books != null && books.Count > 0)
            {
                foreach (object book in books)
                {
                    Dictionary<string, string> item = ParseInfoDict(book as Dictionary<string, object>);
                    if (item != null)
                    {
                        temp.Add(item);
                    }
                }
            }
            return temp;
        }

        /// <summary>
        /// Copies only the Name, Path and Artist entries, and a missing key is simply absent from
        /// the result. A non-string value under one of these keys makes the cast throw.
        /// </summary>
        private Dictionary<string, string> ParseInfoDict(Dictionary<string, object> plistDict)
        {
            Dictionary<string, string> itemProps = new Dictionary<string, string>();
            int        i         = 0;
            foreach (KeyValuePair<string, object> kvp in plistDict)
            {
                if (kvp.Key == "Name")
                {
                    itemProps.Add("Name", (String) kvp.Value);
                }
                if (kvp.Key == "Path")
                {
                    itemProps.Add("Path", (String) kvp.Value);
                }
                if (kvp.Key == "Artist")
                {
                    itemProps.Add("Artist", (String) kvp.Value);
                }
                i++;
            }
            return itemProps;
        }
    }
}
