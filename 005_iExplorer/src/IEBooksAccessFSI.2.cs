/*
 * Presents the device's books as a virtual "Books" folder whose children are built from catalogue
 * files rather than from a folder listing. RefreshChildren waits until the root's media children
 * are loaded, finds the Books folder and its Purchases subfolder, and parses Books.plist and
 * Purchases.plist from their cached local copies. Each catalogue entry becomes an IEBookFSI bound
 * to the folder its catalogue came from. The new children replace both the main and navbar
 * collections, after which the load status becomes Loaded and the UI is refreshed.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Collections.ObjectModel;
using System.IO;
using System.Threading.Tasks;
using Selmelin.MPStatusManager;
using IDeviceLibrary;

namespace iExplorer
{
    class IEBooksAccessFSI : IEFileSystemItem
    {
        /// <summary>
        /// Set when a refresh had to stop because the media children were not loaded yet; the
        /// Children getter then treats the list as still pending.
        /// </summary>
        private bool _waitingOnPathFSIs;

        /// <summary>
        /// Resolved once through BooksRootFolder and cached for later refreshes.
        /// </summary>
        private IEDevicePathFSI _booksRootFolder;

        public IEBooksAccessFSI(IEDeviceRootFSI parentFSI) :
            base(parentFSI, FSItemType.BooksAccess, "Books", "Books", true)
        {
            _relativePath = "Books";
            _displayName = "Books";

            _childrenAreLoaded = IEFSIChildrenLoadingStatus.NotLoaded;
        }

        private IEDevicePathFSI BooksRootFolder
        {
            get
            {
                // Stays null until the parent's children are loaded; once found, the Books folder
                // is cached and its own children are loaded.
                if (_booksRootFolder == null &&
                    ParentNode._childrenAreLoaded == IEFSIChildrenLoadingStatus.Loaded)
                {
                    IEDeviceRootFSI rootFSI =
                        ParentNode as IEDeviceRootFSI;
                    _booksRootFolder =
                        rootFSI.FSIMedia.GetChildWithPath("Books") as IEDevicePathFSI;
                    _booksRootFolder.LoadChildrenIfNeeded();
                }

                return _booksRootFolder;
            }
        }

        public override ObservableCollection<IEFileSystemItem> Children
        {
            get
            {
                if (_childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded ||
                    _waitingOnPathFSIs)
                {
                    new Task(() =>
                    {
                        ThreadedRefresh();
                    });
                }
                // The same collection instance is returned each time, and RefreshChildren refills
                // it in place.
                return _children;
            }
        }

        public override ObservableCollection<IEFileSystemItem> NavbarChildren
        {
            get
            {
                new Task(() =>
                {
                    ThreadedRefresh();
                });

                return _navbarChildren;
            }
        }

        private void ThreadedRefresh()
        {
            RefreshChildren();
        }

        public override void RefreshChildren()
        {
            //if the root item does not have children loaded,
            //load them.
            IEDeviceRootFSI rootFSI =
                ParentNode as IEDeviceRootFSI;
            rootFSI.FSIMedia.LoadChildrenIfNeeded();

            // When not ready, marks the status Loading and flags a retry, leaving the existing
            // children untouched.
            if (rootFSI.FSIMedia._childrenAreLoaded != IEFSIChildrenLoadingStatus.Loaded)
            {
                _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;
                _waitingOnPathFSIs = true;
                return;
            }

            _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;
            _waitingOnPathFSIs = false;

            List<Dictionary<string, string>> downloadedBooksList = null;
            List<Dictionary<string, string>> purchasedBooksList = null;

            // Purchases have their own catalogue in this subfolder, so the folder is loaded before
            // its plist is looked up.
            IEDevicePathFSI purchasesFolder =
                BooksRootFolder.GetChildWithPath("Purchases") as IEDevicePathFSI;
            purchasesFolder.LoadChildrenIfNeeded();

            //Find the downloaded books files
            IEDevicePathFSI downloadsPlistFSI =
                BooksRootFolder.GetChildWithPath("Books.plist") as IEDevicePathFSI;
            // A missing catalogue, or one with no cached local copy, contributes no books.
            if (downloadsPlistFSI != null && downloadsPlistFSI.CachedFilePath != null)
            {
                downloadedBooksList = ParseDictAtPath(downloadsPlistFSI.CachedFilePath);
            }

            //Find the purchased books files
            IEDevicePathFSI purchasesPlistFSI =
                purchasesFolder.GetChildWithPath("Purchases.plist") as IEDevicePathFSI;
            if (purchasesPlistFSI != null && purchasesPlistFSI.CachedFilePath != null)
            {
                purchasedBooksList = ParseDictAtPath(purchasesPlistFSI.CachedFilePath);
            }

            // Downloaded books come first, then purchases; each book resolves its path against the
            // folder its catalogue came from.
            List<IEBookFSI> childBooks = new List<IEBookFSI>();
            if (downloadedBooksList != null)
            {
                foreach (Dictionary<string, string> bookInfo in downloadedBooksList)
                {
                    IEBookFSI bookFSI =
                        new IEBookFSI(this, BooksRootFolder, bookInfo);
                    if (bookFSI != null)
                    {
                        childBooks.Add(bookFSI);
                    }
                }
            }
            if (purchasedBooksList != null)
            {
                foreach (Dictionary<string, string> bookInfo in purchasedBooksList)
                {
                    IEBookFSI bookFSI =
                        new IEBookFSI(this, purchasesFolder, bookInfo);
                    if (bookFSI != null)
                    {
                        childBooks.Add(bookFSI);
                    }
                }
            }

            // Both collections are cleared and refilled together in one delegate, so the main and
            // navbar lists end up identical.
            IEMainWindow.InvokeOnActiveOrNow(true, () =>
            {
                //update the array of children
                _children.Clear();
                _navbarChildren.Clear();
                foreach (IEBookFSI bookFSI in childBooks)
                {
                    _children.Add(bookFSI);
                    _navbarChildren.Add(bookFSI);
                }
            });
            _childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;

            //Load the UI
            RefreshUI();
        }

        public override bool IsReadOnly()
        {
            return true;
        }

        internal override IEControlViewType ControlViewType
        {
            get { return IEControlViewType.Explorer; }
        }

        public override string MountedRelativePath
        {
            get { return DisplayName; }
        }

        public override bool IsMountable
        {
            get { return true; }
        }


        /// <summary>
        /// Does nothing, because RefreshChildren already fills the navbar children.
        /// </summary>
        public override void RefreshNavbarChildren()
        {
            return;
        }


        internal override IENavbarIconType NavbarIcon
        {
            get { return IENavbarIconType.Audiobook; }
        }

        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get { return IECenterAreaViewMode.Explorer; }
        }

        /// <summary>
        /// Returns null when the file is neither a readable XML plist nor convertible from binary;
        /// otherwise returns a list of book entries, possibly empty.
        /// </summary>
        private List<Dictionary<string, string>> ParseDictAtPath(string localPath)
        {
            List<Dictionary<string, string>> booksList =
                new List<Dictionary<string, string>>();

            xdict plistDict = null;
            try
            {
                // Any exception from the XML reader is swallowed and treated as not XML, so a
                // binary plist falls through to conversion.
                plistDict = xdict.open(localPath);
            }
            catch (Exception)
            {
            }

            if (plistDict == null)
            {
                //Convert a binary plist to XML and read that instead
                byte[] newBytes = null;
                BinaryPlist.bplist2xml(localPath, out newBytes, false);
                if (newBytes == null)
                {
                    return null;
                }
                StreamReader reader = new StreamReader(new MemoryStream(newBytes));
                plistDict = xdict.open(reader);
                if (plistDict == null)
                {
                    return null;
                }
            }

            // Each element of the top-level "Books" array is read as a dict, and each becomes one
            // book entry.
            var plistDictTable = plistDict.toDictionary();
            array itemsArray = (array)plistDictTable["Books"];
            if (itemsArray != null && itemsArray.Items != null)
            {
                foreach (dict itemDict in itemsArray.Items)
                {
                    Dictionary<string, string> bookInfo =
                        ParseInfoDict(itemDict);
                    if (bookInfo != null)
                    {
                        booksList.Add(bookInfo);
                    }
                }
            }
            return booksList;
        }

        private Dictionary<string, string> ParseInfoDict(dict plistDict)
        {
            Dictionary<string, string> bookInfo =
                new Dictionary<string, string>();

            // The plist dict stores keys and values as parallel arrays, so dictIndex pairs each
            // key with its value. For example, keys [Artist, Name, Path] with values [a, n, p]
            // give Artist=a, Name=n and Path=p. Other keys are skipped but still advance the
            // index, and a repeated key makes Dictionary.Add throw.
            int dictIndex = 0;
            foreach (string key in plistDict.key)
            {
                if (key == "Name")
                {
                    bookInfo.Add("Name", (string)plistDict.Items[dictIndex]);
                }
                if (key == "Path")
                {
                    bookInfo.Add("Path", (string)plistDict.Items[dictIndex]);
                }
                if (key == "Artist")
                {
                    bookInfo.Add("Artist", (string)plistDict.Items[dictIndex]);
                }
                dictIndex++;
            }
            return bookInfo;
        }
    }
}
