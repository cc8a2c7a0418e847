/*
 * Builds the tree shown for Safari data in an iOS backup: a Bookmarks root read from Bookmarks.db,
 * and a History root built from History.plist and, when present, History.db.
 * IESafariBookmarkObject serves as every node. Folders own a child list; leaves carry a URL or
 * point at an IESafariHistoryObject that holds the visit details. BeginParsing locates the files,
 * calls the loaders and stores up to two roots in Bookmarks. Plist history is sorted into day,
 * week and Older folders relative to today, while History.db visits are appended as ungrouped
 * leaves under the same History root.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data.SQLite;

using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Safari
{
    /// <summary>
    /// Node of the bookmark or history tree. The constructor gives a folder an empty child list and
    /// a leaf none, so Children is null for every leaf.
    /// </summary>
    class IESafariBookmarkObject
    {
        public Boolean _isFolder; //whether bookmark is a URL or a folder
        public String _name; //either a label for folder, or the title of the URL bookmark
        public String _url; //null for folders, URL otherwise
        public UInt32 _rowID;
        private List<IESafariBookmarkObject> _children; //only for folders, list of bookmarks stored in folder - nil for URL bookmarks

        public IESafariHistoryObject _historyObj; //if bookmar entry originated from a history plist, this will be set
        /// <summary>
        /// Day offset from today, zero or negative, of the newest day a history group covers. With
        /// this value d and _historyGroupDuration n, a visit belongs to the group when it falls
        /// strictly after Today+(d+1-n) and strictly before Today+(d+1).
        /// </summary>
        public Int32 _historyGroupDaysAgo;
        public Int32 _historyGroupDuration; //how many days does this group encompass


        public List<IESafariBookmarkObject> DisplayChildren
        {
            get { return Children; }
        }

        public List<IESafariBookmarkObject> Children
        {
            get { return _children; }
        }

        public IESafariBookmarkObject(string name, Boolean isFolder, UInt32 rowID)
        {
            _name = name;
            _isFolder = isFolder;
            _rowID = rowID;
            if (isFolder)
                _children = new List<IESafariBookmarkObject>();
        }

        public String Name
        {
            get { return _name; }
        }

        /// <summary>
        /// A linked history object takes precedence over _url. Without one, a null or empty _url
        /// yields an empty string.
        /// </summary>
        public String URL
        {
            get
            {
                if (_historyObj != null)
                    return _historyObj.url;

                if (!String.IsNullOrEmpty(_url))
                    return _url;

                return "";
            }
        }

        /// <summary>
        /// A count of zero shows as an empty string rather than 0. Zero is the default when the
        /// plist entry has no visitCount.
        /// </summary>
        public String Visits
        {
            get
            {
                if (_historyObj != null && _historyObj.visitCount > 0)
                    return _historyObj.visitCount.ToString();
                else
                    return "";
            }
        }

        /// <summary>
        /// Uses DateTime.ToString(), so the text follows the current culture.
        /// </summary>
        public String DateVisited
        {
            get
            {
                if (_historyObj != null)
                    return _historyObj.lastVisitedDate.ToString();
                else
                    return "";
            }
        }

        /// <summary>
        /// Depth-first, pre-order search that returns the first node with the given row id, or
        /// null. The node itself is checked before its children, and each child subtree is searched
        /// fully before the next sibling. Leaves are not descended into, so their null child list
        /// is not touched.
        /// </summary>
        public static IESafariBookmarkObject bookmarkObjWithRowID(UInt32 rowID, IESafariBookmarkObject rootNode)
        {
            if (rootNode._rowID == rowID)
                    return rootNode;

            if (rootNode._isFolder)
            {
                foreach (IESafariBookmarkObject child in rootNode._children)
                {
                    IESafariBookmarkObject retrievedChild = IESafariBookmarkObject.bookmarkObjWithRowID(rowID, child);
                    if (retrievedChild != null)
                        return retrievedChild;
                }
            }

            return null;
        }
    }

    class IESafariDatabase : IEBackupParser, IEBackupParserProtocol
    {
        private List<IESafariBookmarkObject> _bookmarks;
        public List<IESafariBookmarkObject> Bookmarks { get { return _bookmarks; } }

        public IESafariDatabase(IEBackupFSI backupRootFSI)
            : base(backupRootFSI)
        {
        }

        /****************************************
         **************Bookmarks *****************
         ****************************************/

        public override void BeginParsing()
        {
            // Bookmarks.db and History.plist are loaded only when the backup has them with a
            // nonzero length; History.db only has to exist.
            IEBackupExplorerFSI explorerFSI = _backupRootFSI.fsi_BackupExplorer;

            IEBackupPathFSI bookmarksDBPath = explorerFSI.GetBackupPathFSI("HomeDomain", "Library/Safari/Bookmarks.db");
            IEBackupPathFSI historyPlistPath = explorerFSI.GetBackupPathFSI("HomeDomain", "Library/Safari/History.plist");


            if (historyPlistPath == null) //different address in 2.2
                historyPlistPath = explorerFSI.GetBackupPathFSI("AppDomain-com.apple.mobilesafari", "Library/Safari/History.plist");

            IESafariBookmarkObject bookmarksRootNode = null;
            if (bookmarksDBPath != null && bookmarksDBPath.FileLength > 0)
            {
                String bookmarksDBFilePath = bookmarksDBPath.LocalPath;
                bookmarksRootNode = loadSafariBookmarks(bookmarksDBFilePath);
            }

            IESafariBookmarkObject historyRootNode = null;
            if (historyPlistPath != null && historyPlistPath.FileLength > 0)
            {
                String historyPlistFilePath = historyPlistPath.LocalPath;
                historyRootNode = loadSafariHistory(historyPlistFilePath);
            }

            //as of iOS 8, history includes sqlite for synced devices
            IEBackupPathFSI historyDBPath = explorerFSI.GetBackupPathFSI("AppDomain-com.apple.mobilesafari", "Library/Safari/History.db");
            // History.db entries are appended to the plist History root, or to a new History
            // folder if the plist gave none.
            if (historyDBPath != null)
            {
                String historyFilePath = historyDBPath.LocalPath;
                historyRootNode = AppendIOS8SafariHistory(historyFilePath, historyRootNode);
            }

            // Rebuilt on every call: it holds zero, one or two roots, with the bookmarks root
            // before the history root.
            _bookmarks = new List<IESafariBookmarkObject>();
            if (bookmarksRootNode != null)
                _bookmarks.Add(bookmarksRootNode);
            if (historyRootNode != null)
                _bookmarks.Add(historyRootNode);
        }

        /// <summary>
        /// Reads history_items into an id-to-URL map and closes that connection. It then turns each
        /// row of history_visits into a leaf under safariObj. Each visit makes its own leaf with
        /// visitCount 1, so a page visited three times appears three times. These leaves sit
        /// directly under the root, beside any day groups from the plist. If history_items cannot
        /// be read, safariObj is returned unchanged, possibly null.
        /// </summary>
        private IESafariBookmarkObject AppendIOS8SafariHistory(string ios8HistoryDBPath, IESafariBookmarkObject safariObj)
        {
            SQLiteConnection dbConnection = null;
            SQLiteCommand safariSQLCommand = null;
            SQLiteDataReader itemReader = ParserUtilities.SQLConnectCommandExecute(ios8HistoryDBPath, "history_items", ref dbConnection, ref safariSQLCommand);

            if (itemReader != null)
            {
                Dictionary<long, string> urlHash = new Dictionary<long, string>();
                while (itemReader.Read())
                {
                    long rowID = ParserUtilities.PolishRawSQLLong(itemReader["id"]);
                    String url = ParserUtilities.ConvertSQLToString(itemReader["url"]);
                    // Rows with an empty URL stay out of the map, so their visits are skipped
                    // below. Indexer assignment lets a repeated id overwrite the earlier URL
                    // instead of throwing.
                    if (url != null && url.Length > 0)
                      urlHash[rowID] = url;
                }

                dbConnection.Close(); //close previous connection

                SQLiteDataReader visitTimeReader = ParserUtilities.SQLConnectCommandExecute(ios8HistoryDBPath, "history_visits", ref dbConnection, ref safariSQLCommand);

                if (visitTimeReader != null)
                {

                    // A History folder is created here only once the visits table has been read,
                    // so the method can return null only when there is nothing to add.
                    if (safariObj == null)
                        safariObj = new IESafariBookmarkObject("History", true, 0);

                    while (visitTimeReader.Read())
                    {
                        long historyItemID = ParserUtilities.PolishRawSQLLong(visitTimeReader["history_item"]);

                        if (urlHash.ContainsKey(historyItemID))
                        {
                            string url = urlHash[historyItemID];
                            DateTime visitTime = ParserUtilities.PolishSQLDate(visitTimeReader["visit_time"]);
                            string title = ParserUtilities.ConvertSQLToString(visitTimeReader["title"]);
                            // A visit is dropped when its title is empty, and also when its
                            // history_item has no URL in the map.
                            if (title != null && title.Length > 0)
                            {
                                IESafariHistoryObject actualHistObj = new IESafariHistoryObject();
                                actualHistObj.title = title;
                                actualHistObj.url = url;
                                actualHistObj.visitCount = 1; //not available in this table
                                actualHistObj.lastVisitedDate = visitTime;

                                IESafariBookmarkObject histEntry = new IESafariBookmarkObject(actualHistObj.title, false, 0);
                                histEntry._historyObj = actualHistObj;
                                safariObj.Children.Add(histEntry);                                
                            }
                        }
                    }

                }
            }
            return safariObj;
        }

        /// <summary>
        /// Converts the binary plist to XML bytes through BinaryPlist.bplist2xml and reads the
        /// WebHistoryDates array into IESafariHistoryObject items. Each item is then filed as a
        /// leaf into the first matching group from getPreviousDayHistoryGroups. Groups that receive
        /// nothing are removed, and an item whose date fits no group is left out of the tree.
        /// Returns null when the conversion yields no data or the XML does not open as a
        /// dictionary.
        /// </summary>
        private IESafariBookmarkObject loadSafariHistory(String historyPlistPath)
        {
            if (historyPlistPath == null)
                throw new ApplicationException("The history database cannot be nothing.");

            if (!File.Exists(historyPlistPath))
                throw new ApplicationException("The history database could not be found: " + historyPlistPath);

            Byte[] histPlistData = null;
            BinaryPlist.bplist2xml(historyPlistPath, out histPlistData, false);
            if (histPlistData == null)
                return null; //empty or not found history plist

            List<IESafariHistoryObject> historyList = new List<IESafariHistoryObject>();
            using (StreamReader reader = new StreamReader(new MemoryStream(histPlistData)))
            {
                xdict plistDict = xdict.open(reader);
                if (plistDict == null)
                    return null;

                Dictionary<String, Object> plistRootDict = new Dictionary<String, Object>();
                plistRootDict = plistDict.toDictionary();

                // This is now an dictionary with keys pointing to known values
                // WebHistoryDates, WebHistoryFileVersion are the only ones, but the key we want is WebHistoryDates

                array webHistoryDates = (array)plistRootDict["WebHistoryDates"]; 

                // A missing WebHistoryDates key throws KeyNotFoundException from the dictionary
                // indexer. Each entry's key list and Items list run in parallel, so a key's
                // position is the position of its value.
                foreach (dict entry in webHistoryDates.Items)
                {
                    Int32 titleIndex = -1;
                    Int32 urlIndex = -1;
                    Int32 lastVisitedIndex = -1;
                    Int32 visitCountIndex = -1;
                    Int32 redirectURLsIndex = -1;
                    Int32 currentIndex = 0;

                    // Example: keys "", "title", "lastVisitedDate", "visitCount" give urlIndex 0,
                    // titleIndex 1, lastVisitedIndex 2 and visitCountIndex 3. The URL sits under
                    // the empty key, and an unknown key only advances currentIndex.
                    foreach (String key in entry.key)
                    {
                        if (key == "title")
                        {
                            titleIndex = currentIndex;
                        }
                        else if (key == "lastVisitedDate")
                        {
                            lastVisitedIndex = currentIndex;
                        }
                        else if (key == "visitCount")
                        {
                            visitCountIndex = currentIndex;
                        }
                        else if (key == "redirectURLs")
                        {
                            redirectURLsIndex = currentIndex;
                        }
                        else if (String.IsNullOrEmpty(key))
                        {
                            urlIndex = currentIndex;
                        }

                        currentIndex++;
                    }

                    IESafariHistoryObject histObj = new IESafariHistoryObject();

                    // URL should actually be the redirectURL anyway
                    if (redirectURLsIndex >= 0)
                    {
                        // When both are present, the first redirect URL wins over the empty-key
                        // URL.
                        array redirectArr = (array)entry.Items[redirectURLsIndex];
                        histObj.url = redirectArr.Items[0].ToString();
                    }
                    else if (urlIndex >= 0)
                    {
                        histObj.url = (String)entry.Items[urlIndex];
                    }
                    else
                    {
                        // An entry with neither a redirect list nor an empty key is logged and
                        // left out of historyList.
                        TorriVo.LogViewer.LogEvent(TorriVo.LogType.Error, "**No URL found**");
                        continue; //no URL for this history object - skip this object
                    }

                    if (titleIndex >= 0)
                    {
                        histObj.title = (String)entry.Items[titleIndex];
                    }
                    else
                    {
                        histObj.title = histObj.url; //same as the URL
                    }

                    // Without lastVisitedDate the field stays DateTime.MinValue. That is outside
                    // every group's range, because the Older group's lower bound is exclusive, so
                    // such an entry is not placed below.
                    if (lastVisitedIndex >= 0)
                    {
                        histObj.lastVisitedDate = ParserUtilities.PolishSQLDate(entry.Items[lastVisitedIndex]);
                    }
                    if (visitCountIndex >= 0)
                    {
                        // The cast shows the count is held as a string. Text that is not an
                        // integer makes Int32.Parse throw FormatException, which ends the whole
                        // load.
                        histObj.visitCount = Int32.Parse((String)entry.Items[visitCountIndex]);
                    }

                    historyList.Add(histObj);
                }
            }

            List<IESafariBookmarkObject> historyGroups = getPreviousDayHistoryGroups();

            IESafariBookmarkObject historyNode = new IESafariBookmarkObject("History", true, 0);
            foreach (IESafariHistoryObject histObj in historyList)
            {
                IESafariBookmarkObject linkNode = new IESafariBookmarkObject(histObj.title, false, 0);
                linkNode._historyObj = histObj;

                foreach (IESafariBookmarkObject group in historyGroups)
                {
                    // Worked example for the Yesterday group, d = -1 and n = 1: the visit must be
                    // before Today+0 and after Today-1, so any time inside yesterday fits. The
                    // break then places the link only in the first, newest matching group.
                    Int32 afterOlderDate = DateTime.Compare(histObj.lastVisitedDate, DateTime.Today.AddDays(group._historyGroupDaysAgo + 1));
                    Int32 newerDateGroupStart =  DateTime.Compare(histObj.lastVisitedDate, DateTime.Today.AddDays(group._historyGroupDaysAgo + 1 - group._historyGroupDuration));
                    if (afterOlderDate < 0 && newerDateGroupStart > 0) //if after older date and before group booundaries no additional time
                    {
                        group.Children.Add(linkNode);
                        break;
                    }
                }
            }

            // Empty groups are collected first and removed afterwards, because removing from
            // historyGroups inside a foreach over it would throw.
            List<IESafariBookmarkObject> discardGroups = new List<IESafariBookmarkObject>();
            foreach (IESafariBookmarkObject group in historyGroups)
                if (group.Children.Count == 0)
                    discardGroups.Add(group);
            foreach (IESafariBookmarkObject group in discardGroups)
                if (historyGroups.Contains(group))
                    historyGroups.Remove(group);

            // Surviving groups keep their newest-to-oldest order as children of the History
            // folder.
            foreach (IESafariBookmarkObject group in historyGroups)
                historyNode.Children.Add(group);

            return historyNode;
        }

        /// <summary>
        /// Builds twelve folders, newest first: seven one-day groups for today back to six days
        /// ago, four seven-day week groups, and one Older group.
        /// </summary>
        private List<IESafariBookmarkObject> getPreviousDayHistoryGroups()
        {
            List<IESafariBookmarkObject> groups = new List<IESafariBookmarkObject>();

            // days runs 0 down to -6. Only 0 and -1 get fixed names; the rest show their date in
            // the format below, which depends on the current culture.
            for (Int32 days = 0; days >= -6; days--)
            {
                String dayName = null;
                switch (days)
                {
                    case 0:
                        dayName = "Today";
                        break;
                    case -1:
                        dayName = "Yesterday";
                        break;
                    default:
                        dayName = DateTime.Today.AddDays(days).ToString("ddd, MMM dd");
                        break;
                }
                IESafariBookmarkObject group = new IESafariBookmarkObject(dayName, true, 0);
                group._historyGroupDaysAgo = days;
                group._historyGroupDuration = 1;
                groups.Add(group);
            }

            Int32 beforeDays = 0;
            // weeks takes -7, -14, -21 and -28, and -35 ends the loop. The 1 Week Ago group (d =
            // -7, n = 7) covers after Today-13 and before Today-6, which joins the six-days-ago
            // group. 4 Weeks Ago reaches back to just after Today-34.
            for (Int32 weeks = -7; weeks >= -30; weeks += -7)
            {
                IESafariBookmarkObject group = null;
                // weeks / (-7) is the week count, 1 to 4; only 1 takes the singular label.
                if ((weeks / (-7)) == 1)
                    group = new IESafariBookmarkObject((weeks / (-7)) + " Week Ago", true, 0);
                else
                    group = new IESafariBookmarkObject((weeks / (-7)) + " Weeks Ago", true, 0);

                group._historyGroupDaysAgo = weeks;
                group._historyGroupDuration = 7;

                // beforeDays ends as -35, so Older's upper bound, Today+(-35+1) = Today-34, is
                // where 4 Weeks Ago stops.
                if ((weeks - 7) < beforeDays)
                    beforeDays = (weeks - 7);

                groups.Add(group);
            }

            IESafariBookmarkObject olderGroup = new IESafariBookmarkObject("Older", true, 0);
            olderGroup._historyGroupDaysAgo = beforeDays;
            // Older spans every day before -34, reaching back to DateTime.MinValue.
            olderGroup._historyGroupDuration = (Int32)(DateTime.Today - DateTime.MinValue).TotalDays + beforeDays + 1;
            groups.Add(olderGroup);

            return groups;
        }

        /// <summary>
        /// Reads the bookmarks table in one pass into a tree rooted at the row whose parent is
        /// NULL. If several rows have a NULL parent, the last one read becomes the root. Returns
        /// null if the table cannot be read or holds no such row.
        /// </summary>
        private IESafariBookmarkObject loadSafariBookmarks(String bookmarksDBPath)
        {
            if (bookmarksDBPath == null)
                throw new ApplicationException("The bookmark database cannot be nothing.");

            if (!File.Exists(bookmarksDBPath))
                throw new ApplicationException("The bookmark database could not be found: " + bookmarksDBPath);

            SQLiteConnection dbConnection = null;
            SQLiteCommand bookmarksSQLCommand = null;
            // Rows whose parent has not been read yet are held back and attached after all rows
            // are read.
            SQLiteDataReader bookmarksReader = ParserUtilities.SQLConnectCommandExecute(bookmarksDBPath, "bookmarks", ref dbConnection, ref bookmarksSQLCommand);

            IESafariBookmarkObject root = null;
            if (bookmarksReader != null)
            {
                List<KeyValuePair<UInt32, IESafariBookmarkObject>> pending = new List<KeyValuePair<UInt32, IESafariBookmarkObject>>();
                while (bookmarksReader.Read())
                {
                    String name = ParserUtilities.ConvertSQLToString(bookmarksReader["title"]);
                    // The type column, read through PolishSQLBool, decides folder or leaf; only
                    // leaves read the url column.
                    Boolean isFolder = ParserUtilities.PolishSQLBool(bookmarksReader["type"]);
                    UInt32 rowID = ParserUtilities.PolishRawSQLUInt(bookmarksReader["id"]);

                    IESafariBookmarkObject bookmark = new IESafariBookmarkObject(name, isFolder, rowID);
                    if (!isFolder)
                        bookmark._url = ParserUtilities.ConvertSQLToString(bookmarksReader["url"]);

                    Object parentIDObj = bookmarksReader["parent"];
                    UInt32 parentID = 0;
                    if (Object.ReferenceEquals(parentIDObj, System.DBNull.Value))
                    {
                        root = bookmark;
                        root._name = "Bookmarks"; //override root name "Standard" - strangely defined - and call it modern "Bookmarks"
                    }
                    else
                    {
                        parentID = ParserUtilities.PolishRawSQLUInt(parentIDObj);
                        // Held back if no root has been read yet or the parent row was not seen.
                        IESafariBookmarkObject parentBookmark = root == null ? null : IESafariBookmarkObject.bookmarkObjWithRowID(parentID, root);
                        if (parentBookmark != null)
                            parentBookmark.Children.Add(bookmark);
                        else
                            pending.Add(new KeyValuePair<UInt32, IESafariBookmarkObject>(parentID, bookmark));
                    }
                }

                // Pending rows are retried against the built tree until a whole pass attaches
                // nothing, which also resolves chains whose parent was itself pending. Rows whose
                // parent never appears stay in pending and are not returned. Example: root 1, then
                // row 3 with parent 2, then row 2 with parent 1. Row 3 goes to pending, row 2
                // attaches at once, and the first retry pass attaches row 3.
                Boolean attached = true;
                while (attached && root != null && pending.Count > 0)
                {
                    attached = false;
                    // Walking from the end means RemoveAt(i) shifts only entries already visited.
                    // Within a pass, pending rows therefore attach in reverse reading order.
                    for (Int32 i = pending.Count - 1; i >= 0; i--)
                    {
                        IESafariBookmarkObject parentBookmark = IESafariBookmarkObject.bookmarkObjWithRowID(pending[i].Key, root);
                        if (parentBookmark != null)
                        {
                            parentBookmark.Children.Add(pending[i].Value);
                            pending.RemoveAt(i);
                            attached = true;
                        }
                    }
                }
            }
            dbConnection.Close();
            return root;
        }
        public override IEFileSystemItem GetActiveFSI()
        {
            return _backupRootFSI.fsi_Safari;
        }
    }

    /// <summary>
    /// Visit details behind one history leaf; title and url start as empty strings rather than
    /// null.
    /// </summary>
    class IESafariHistoryObject
    {
        public String title = "";
        public String url = "";
        public DateTime lastVisitedDate;
        public int visitCount;
    }
}
