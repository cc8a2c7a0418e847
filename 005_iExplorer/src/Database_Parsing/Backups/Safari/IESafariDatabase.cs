/*
 * Reads Safari data from a device backup and exposes it as at most two trees for the UI: the
 * bookmark tree and a History folder. BeginParsing finds cached copies of the bookmark database
 * and the history plist and database. It loads the plist history first, appends the database
 * history to the same list, and then sorts every entry into date folders such as Today, weekly
 * ranges and Older. Bookmark rows are linked to their parents by row ID, and rows whose parent has
 * not been read yet are held back until every row is in. Setting Bookmarks raises PropertyChanged,
 * so bound views pick up the result.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Safari {
    public class IESafariDatabase : IEBackupParser, IEBackupParserProtocol, INotifyPropertyChanged {
        private List<IESafariBookmarkObject> _bookmarks;

        public List<IESafariBookmarkObject> Bookmarks { get => _bookmarks; set { if (Equals(_bookmarks, value)) return; _bookmarks = value; OnPropertyChanged("Bookmarks"); } }

        public IESafariDatabase(IEBackupFSI backupRootFSI) : base(backupRootFSI) { }

        public override void BeginParsing() {
            // Below, a null path is treated as the file not being in the backup.
            var bookmarksDBPath = BackupRootFSI.GetCachedBackupFile("HomeDomain", "Library/Safari/Bookmarks.db");

            var historyDBPath_iOS8 = BackupRootFSI.GetCachedBackupFile("AppDomain-com.apple.mobilesafari", "Library/Safari/History.db");

            // The HomeDomain history database is preferred, and the app-domain copy is used only
            // when that one is absent, so at most one history database is read.
            var historyDBPath_iOS7 = BackupRootFSI.GetCachedBackupFile("HomeDomain", "Library/Safari/History.db") ?? historyDBPath_iOS8;

            // Older systems keep the history plist in HomeDomain, others in the browser's app domain.
            var historyPlistPath = BackupRootFSI.GetCachedBackupFile("HomeDomain", "Library/Safari/History.plist") ?? BackupRootFSI.GetCachedBackupFile("AppDomain-com.apple.mobilesafari", "Library/Safari/History.plist");

            var bookmarks = bookmarksDBPath != null ? loadSafariBookmarks(bookmarksDBPath) : null;
            // Without a plist, history starts as an empty list, so database rows and grouping
            // still work.
            var historyItems = historyPlistPath != null ? loadSafariHistory(historyPlistPath) : new List<IESafariHistoryObject>();
            
            if (historyDBPath_iOS7 != null) {
                // Database rows are added after the plist rows with no merging, so a page found in
                // both sources appears twice.
                historyItems = AppendIOS8SafariHistory(historyDBPath_iOS7, historyItems);
            }

            // The History folder is built even with no history; it then has no date folders,
            // because empty groups are removed.
            var rootHistoryNode = GroupHistoryItemsByDate(historyItems);

            if (bookmarks != null) bookmarks.IsSelectedInNavbar = true;

            // bookmarks is null when no bookmark database was cached, while the History node is
            // always built.
            Bookmarks = new List<IESafariBookmarkObject>() {bookmarks, rootHistoryNode}.Compact().ToList();
        }

        /// <summary>
        /// One query keeps, for each history item, the visit with the latest visit_time and takes
        /// the title stored on that visit. It joins history_items for the URL and the total visit
        /// count. Two visits tied at the latest time give two rows. Rows are added to the passed
        /// list, and that same list is returned.
        /// </summary>
        private List<IESafariHistoryObject> AppendIOS8SafariHistory(string ios8HistoryDBPath, List<IESafariHistoryObject> historyItemsList) {
            var connectionStringBookmark = ParserUtilities.SqliteConnectionString(ios8HistoryDBPath);
            var selectCommand = @"SELECT url, visit_count, last_visit, title 
                  FROM history_items hi
                  INNER JOIN (SELECT hv.history_item, last_visit, title
                              FROM history_visits hv
                              INNER JOIN (SELECT history_item, MAX(visit_time) last_visit
                                          FROM history_visits
                                          GROUP BY history_item) lhv
                              ON hv.history_item = lhv.history_item AND
                                 hv.visit_time = lhv.last_visit) lv
                  ON hi.id = lv.history_item";

            // The using blocks close the connection, command and reader even when the query
            // throws.
            using (var msBookmarkConnection = new SQLiteConnection(connectionStringBookmark)) {
                msBookmarkConnection.Open();
                using (var command = new SQLiteCommand(selectCommand, msBookmarkConnection)) {
                    using (var reader = command.ExecuteReader()) {
                        while (reader.Read()) {
                            var itemNode = new IESafariHistoryObject();
                            itemNode.title = ParserUtilities.ConvertSQLToString(reader["title"]);
                            itemNode.url = ParserUtilities.ConvertSQLToString(reader["url"]);
                            itemNode.visitCount = ParserUtilities.PolishRawSQLInt(reader["visit_count"]);
                            itemNode.lastVisitedDate = reader.SafeGetDate("last_visit");
                            historyItemsList.Add(itemNode);
                        }
                    }
                }
            }
            
            return historyItemsList;
        }

        private List<IESafariHistoryObject> loadSafariHistory(string historyPlistPath) {
            // Both checks throw; BeginParsing calls this only with a path it has found.
            if (historyPlistPath == null) throw new ApplicationException("The history database cannot be nothing.");

            if (!File.Exists(historyPlistPath)) throw new ApplicationException("The history database could not be found: " + historyPlistPath);

            byte[] data = null;
            // Converts the binary plist to XML bytes so that xdict can parse it. If no bytes come
            // back, the history is empty.
            BinaryPlist.bplist2xml(historyPlistPath, out data, debug: false);
            if (data == null)
                return new List<IESafariHistoryObject>();

            var retList = new List<IESafariHistoryObject>();

            using (var reader = new StreamReader(new MemoryStream(data))) {
                var doc = xdict.open(reader);
                if (doc == null)
                    return retList;
                var root = doc.toDictionary();

                // Each entry is a dict whose keys and values sit in two lists, item.key and
                // item.Items, matched by position.
                var historyDates = ((array)root["WebHistoryDates"]).Items;

                foreach (dict item in historyDates) {
                    int titleIndex = -1;
                    int urlIndex_alt = -1;
                    int lastVisitDateIndex = -1;
                    int visitCountIndex = -1;
                    int redirectURLIndex = -1;

                    var keyIndex = 0;
                    // Records the position of each known key; any other key that is null or empty
                    // gives the position of the URL.
                    foreach (string key in item.key) {
                        switch (key) {
                            case "title":
                                titleIndex = keyIndex;
                                break;
                            case "lastVisitedDate":
                                lastVisitDateIndex = keyIndex;
                                break;
                            case "visitCount":
                                visitCountIndex = keyIndex;
                                break;
                            case "redirectURLs":
                                redirectURLIndex = keyIndex;
                                break;
                            default:
                                if (string.IsNullOrEmpty(key)) urlIndex_alt = keyIndex;
                                break;
                        }

                        keyIndex++;
                    }

                    var itemNode = new IESafariHistoryObject();

                    // The first redirect URL is preferred over the plain URL, and entries with
                    // neither are skipped.
                    if (redirectURLIndex >= 0) {
                        var redirectURLs = (array)item.Items[redirectURLIndex];
                        itemNode.url = redirectURLs.Items[0].ToString();
                    } else if (urlIndex_alt >= 0) {
                        itemNode.url = (string)item.Items[urlIndex_alt];
                    } else continue;

                    // With no title key, the title falls back to the URL, so the display never
                    // shows a blank name.
                    if (titleIndex >= 0)
                        itemNode.title = (string)item.Items[titleIndex];
                    else itemNode.title = itemNode.url;

                    if (lastVisitDateIndex >= 0) {
                        // The plist writes the seconds as text with a '.' whatever the machine's culture.
                        var dateDouble = Convert.ToDouble(item.Items[lastVisitDateIndex], System.Globalization.CultureInfo.InvariantCulture);
                        itemNode.lastVisitedDate = ParserUtilities.PolishSQLDate(dateDouble);
                    }

                    // visitCount stays 0 when the key is absent.
                    if (visitCountIndex >= 0)
                        itemNode.visitCount = int.Parse((string)item.Items[visitCountIndex]);

                    retList.Add(itemNode);
                }
            }

            return retList;
        }

        /// <summary>
        /// Wraps each entry in a leaf node with RowID 0 and puts it in the first group whose open
        /// range, from Today+DaysAgo+1-Duration to Today+DaysAgo+1, holds its visit time. For
        /// example, Yesterday has DaysAgo -1 and Duration 1, so it takes visits strictly between
        /// Today-1 and Today.
        /// </summary>
        private IESafariBookmarkObject GroupHistoryItemsByDate(List<IESafariHistoryObject> historyItemsList) {
            var groupsList = getPreviousDayHistoryGroups();

            // history (items grouped into subfolders by date ranges from above method)
            var rootHistoryNode = new IESafariBookmarkObject("History", true, 0);
            foreach (var historyItem in historyItemsList) {
                var item = new IESafariBookmarkObject(historyItem.title, false, 0) {HistoryObj = historyItem};
                foreach (var group in groupsList) {
                    // A missing date becomes DateTime.MinValue, which no range includes, so
                    // undated entries are left out. So are visits from tomorrow on, and any visit
                    // exactly on a boundary, such as midnight at the start of today, because both
                    // ends are exclusive.
                    if (DateTime.Compare(historyItem.lastVisitedDate ?? DateTime.MinValue, DateTime.Today.AddDays(group.HistoryGroupDaysAgo + 1)) < 0 &
                        DateTime.Compare(historyItem.lastVisitedDate ?? DateTime.MinValue, DateTime.Today.AddDays(group.HistoryGroupDaysAgo + 1 - group.HistoryGroupDuration)) > 0) {
                        group.Children.Add(item);
                        break;
                    }
                }
            }

            // Date folders that got no entries are dropped, so the tree shows only ranges that
            // have history.
            var remList = groupsList.Where(x => x.Children.Count == 0).ToList();
            groupsList.RemoveAll(x => remList.Contains(x));

            rootHistoryNode.Children = groupsList;

            return rootHistoryNode;
        }

        /// <summary>
        /// Builds 12 folders in this order: Today, Yesterday, five named days back to Today-6, four
        /// week folders and Older. Their ranges touch end to end without overlapping.
        /// </summary>
        private List<IESafariBookmarkObject> getPreviousDayHistoryGroups() {
            var groupsList = new List<IESafariBookmarkObject>();
            for (int i = 0; i >= -6; i += -1) {
                string itemGroupName = null;
                switch (i) {
                    case -1:
                        itemGroupName = "Yesterday";
                        break;
                    case 0:
                        itemGroupName = "Today";
                        break;
                    default:
                        // The label uses the current culture's day and month names.
                        itemGroupName = DateTime.Today.AddDays(i).ToString("ddd, MMM dd");
                        break;
                }

                var itemGroupNode = new IESafariBookmarkObject(itemGroupName, true, 0);
                itemGroupNode.HistoryGroupDaysAgo = i;
                itemGroupNode.HistoryGroupDuration = 1;
                groupsList.Add(itemGroupNode);
            }

            var prevDaysCutoff = 0;
            // i takes -7, -14, -21 and -28, giving 1 to 4 Weeks Ago. Week n covers Today-7n-6 to
            // Today-7n+1, so week 1 runs from Today-13 to Today-6, where the sixth named day ends.
            for (int i = -7; i >= -30; i += -7) {
                IESafariBookmarkObject itemGroupNode = null;
                if (i / -7 == 1)
                    itemGroupNode = new IESafariBookmarkObject((i / -7).ToString() + " Week Ago", true, 0);
                else itemGroupNode = new IESafariBookmarkObject((i / -7).ToString() + " Weeks Ago", true, 0);
                itemGroupNode.HistoryGroupDaysAgo = i;
                itemGroupNode.HistoryGroupDuration = 7;
                // After the last week, i-7 is -35, so Older's upper edge, Today+(-35+1) =
                // Today-34, is exactly where 4 Weeks Ago starts.
                if (i - 7 < prevDaysCutoff) {
                    prevDaysCutoff = i - 7;
                }

                groupsList.Add(itemGroupNode);
            }

            var itemGroupNodeOlder = new IESafariBookmarkObject("Older", true, 0);
            itemGroupNodeOlder.HistoryGroupDaysAgo = prevDaysCutoff;
            // "Older" covers (DateTime.MinValue, Today-34).
            itemGroupNodeOlder.HistoryGroupDuration = (int)(DateTime.Today - DateTime.MinValue).TotalDays + prevDaysCutoff + 1;
            groupsList.Add(itemGroupNodeOlder);

            return groupsList;
        }

        private IESafariBookmarkObject loadSafariBookmarks(string bookmarksDBPath) {
            // Both checks throw; BeginParsing calls this only with a path it has found.
            if (bookmarksDBPath == null) throw new ApplicationException("The bookmark database cannot be nothing.");

            if (!File.Exists(bookmarksDBPath)) throw new ApplicationException("The bookmark database could not be found: " + bookmarksDBPath);

            SQLiteConnection conn = null;
            SQLiteCommand comm = null;
            SQLiteDataReader dataReader;
            dataReader = ParserUtilities.SQLConnectCommandExecute(bookmarksDBPath, "bookmarks", ref conn, ref comm);

            IESafariBookmarkObject root = null;

            if (dataReader != null) {
                // Each child is attached by searching the tree built so far, and the row with a
                // null parent becomes the root. A row whose parent was not read yet waits in
                // pending until after the last row.
                var pending = new List<KeyValuePair<uint, IESafariBookmarkObject>>();
                while (dataReader.Read()) {
                    var title = ParserUtilities.ConvertSQLToString(dataReader["title"]);
                    var isFolder = ParserUtilities.PolishSQLBool(dataReader["type"]);
                    var item_id = ParserUtilities.PolishRawSQLUInt(dataReader["id"]);

                    var _bookmarkObj = new IESafariBookmarkObject(title, isFolder, item_id);
                    // Only non-folder rows read the url column; folders keep a null Url.
                    if (isFolder == false) _bookmarkObj.Url = ParserUtilities.ConvertSQLToString(dataReader["url"]);

                    var rowId = dataReader["parent"];
                    // If several rows have a null parent, the last one read becomes the root and
                    // is renamed.
                    if (rowId == DBNull.Value) {
                        root = _bookmarkObj;
                        root.Name = "Bookmarks";
                    } else {
                        // Until the root is read, every row with a parent goes to pending.
                        var parentNode = root == null ? null : IESafariBookmarkObject.bookmarkObjWithRowID(ParserUtilities.PolishRawSQLUInt(rowId), root);
                        if (parentNode != null) parentNode.Children.Add(_bookmarkObj);
                        else pending.Add(new KeyValuePair<uint, IESafariBookmarkObject>(ParserUtilities.PolishRawSQLUInt(rowId), _bookmarkObj));
                    }
                }

                // Passes over pending repeat until one attaches nothing, because a newly attached
                // row can be the parent of others. Example: pending holds C (parent B), B (parent
                // A) and A (parent root); pass 1 attaches A, pass 2 B, pass 3 C, and pass 4 none,
                // so the loop stops. Rows whose parent never appears stay in pending and are left
                // out of the tree.
                for (var attached = true; attached && root != null;) {
                    attached = false;
                    // Iterating over a copy is what lets rows be removed from pending inside the
                    // loop.
                    foreach (var item in pending.ToList()) {
                        var parentNode = IESafariBookmarkObject.bookmarkObjWithRowID(item.Key, root);
                        if (parentNode == null) continue;
                        parentNode.Children.Add(item.Value);
                        pending.Remove(item);
                        attached = true;
                    }
                }
            }

            conn.Close();
            // Only the root's direct children are filtered. Top-level bookmarks stay, and a
            // top-level folder stays only if some bookmark lies below it at any depth; empty
            // folders deeper down are kept.
            root.Children = root.Children.Where(x => x.IsFolder == false || x.ChildBookmarksRecursive.ToList().Count > 0).ToList();

            return root;
        }

        public override FileSystemItem GetActiveFSI() {
            return BackupRootFSI.fsi_Safari;
        }

        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName) {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
