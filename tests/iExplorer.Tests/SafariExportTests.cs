/*
 * Checks Safari history and bookmarks as read from SQLite files built here, then the CSV, text and
 * HTML files the export task writes from them. Database creates each file in its own folder under
 * Dir, and Call reaches the reader's non-public per-database methods by name. History chains
 * AppendIOS8SafariHistory into GroupHistoryItemsByDate and flattens the day buckets. Export
 * creates the task, lets the caller set its inputs, points TargetFilePath at a fresh file, runs
 * the task to its end and returns the written text. NotesTests and SafariUntitledBookmarkTests
 * reuse Database, Call, Export and Set.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Reflection;
using iExplorer.Database_Parsing.Backups.Safari;
using iExplorer.Tasks.UserActionTasks.Safari;
using Xunit;

namespace iExplorer.Tests
{
    /// <summary>
    /// Safari's reader on its two databases, then its three exports from what it read. The reader
    /// is called at its per-database methods (BeginParsing asks the backup item, which does not
    /// load under Mono); each export starts behind its registration check and save dialog.
    /// </summary>
    public class SafariExportTests
    {
        /// <summary>
        /// One folder, created once when the class is first used; Database and Export add
        /// GUID-named entries under it, so files from different tests do not collide.
        /// </summary>
        static readonly string Dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ie-safari-" + Guid.NewGuid().ToString("N"))).FullName;

        /// <summary>
        /// Runs sql, which may hold several statements, against a new SQLite file and returns its
        /// path. Each file gets its own GUID folder, so two tests can both use a name such as
        /// History.db.
        /// </summary>
        internal static string Database(string name, string sql)
        {
            var path = Path.Combine(Dir, Guid.NewGuid().ToString("N"), name);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            // Opening a connection to a path that does not exist yet creates the database file.
            using (var conn = new SQLiteConnection("Data Source=" + path))
            {
                conn.Open();
                using (var cmd = new SQLiteCommand(sql, conn)) cmd.ExecuteNonQuery();
            }
            return path;
        }

        /// <summary>
        /// Finds an instance method that is not public on the object's runtime type. If the name is
        /// not found, GetMethod returns null and the call fails. An exception thrown by the method
        /// itself arrives wrapped in TargetInvocationException.
        /// </summary>
        internal static object Call(object target, string method, params object[] args)
            => target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(target, args);

        // Seconds since 2001-01-01 (the device's epoch) of a moment `daysAgo` before now, noon local.
        static double DeviceTime(int daysAgo) => (DateTime.Today.AddDays(-daysAgo).AddHours(12) - new DateTime(2001, 1, 1)).TotalSeconds;

        /// <summary>
        /// Item a has two visits, 9 days ago titled "Old title" and today titled "Page A", and a
        /// visit count of 3. Item b has one visit yesterday, and the third item has none, so two
        /// rows are expected.
        /// </summary>
        static List<IESafariBookmarkObject> History()
        {
            var path = Database("History.db",
                "CREATE TABLE history_items (id INTEGER PRIMARY KEY, url TEXT, visit_count INTEGER);" +
                "CREATE TABLE history_visits (id INTEGER PRIMARY KEY, history_item INTEGER, visit_time REAL, title TEXT);" +
                "INSERT INTO history_items VALUES (1, 'https://example.org/a', 3), (2, 'https://example.org/b', 1), (3, 'https://example.org/never', 0);" +
                $"INSERT INTO history_visits VALUES (1, 1, {DeviceTime(9)}, 'Old title'), (2, 1, {DeviceTime(0)}, 'Page A'), (3, 2, {DeviceTime(1)}, 'Page B');");
            var reader = new IESafariDatabase(null);
            // Invoke returns object, so the history list is cast back.
            var items = (List<IESafariHistoryObject>)Call(reader, "AppendIOS8SafariHistory", path, new List<IESafariHistoryObject>());
            // The root holds one bucket per day, each holding its items. Flattening the buckets
            // puts today's Page A before yesterday's Page B.
            var root = (IESafariBookmarkObject)Call(reader, "GroupHistoryItemsByDate", items);
            return root.Children.SelectMany(g => g.Children).ToList();
        }

        /// <summary>
        /// CreateInstance with true also reaches a non-public constructor. TargetFilePath is set
        /// after the caller's properties, so set cannot redirect the output. Start and Wait run the
        /// export to its end before the file is read.
        /// </summary>
        internal static string Export(Action<UserActionExportSafari> set, string extension)
        {
            var task = (UserActionExportSafari)Activator.CreateInstance(typeof(UserActionExportSafari), true);
            set(task);
            var file = Path.Combine(Dir, Guid.NewGuid().ToString("N") + extension);
            typeof(UserActionExportSafari).GetProperty("TargetFilePath").SetValue(task, file);
            task.Start();
            task.Wait();
            return File.ReadAllText(file);
        }

        /// <summary>
        /// Sets a task property by name through reflection.
        /// </summary>
        internal static void Set(UserActionExportSafari task, string property, object value) => typeof(UserActionExportSafari).GetProperty(property).SetValue(task, value);

        [Fact]
        public void HistoryReadsLastVisitsGroupedByDay()
        {
            var history = History();

            // One row per visited item, with its latest visit's title and time; unvisited items are left out.
            Assert.Equal(new[] { "Page A", "Page B" }, history.Select(h => h.Name));
            // DeviceTime(0) is today at 12:00, so the round trip through the 2001 epoch has to
            // give back exactly that moment.
            Assert.Equal(DateTime.Today.AddHours(12), history[0].DateVisited);
            // VisitsString comes from visit_count (3), not from the two rows in history_visits.
            Assert.Equal("3", history[0].VisitsString);
            // The search box finds a history entry by the URL the list shows.
            Assert.Equal(new[] { "Page B" }, history.Where(h => h.MatchesFilterText("ORG/B")).Select(h => h.Name));
        }

        [Fact]
        public void VisitOlderThanAYearIsListedUnderOlder()
        {
            // 500 days is past one year, so the lone item lands in the bucket named Older.
            var items = new List<IESafariHistoryObject> { new IESafariHistoryObject { title = "Long ago", lastVisitedDate = DateTime.Today.AddDays(-500) } };
            var root = (IESafariBookmarkObject)Call(new IESafariDatabase(null), "GroupHistoryItemsByDate", items);

            Assert.Equal("Older", Assert.Single(root.Children).Name);
        }

        [Fact]
        public void EmptyHistoryGivesAnEmptyHistoryNode()
        {
            var path = Database("History.db",
                "CREATE TABLE history_items (id INTEGER PRIMARY KEY, url TEXT, visit_count INTEGER);" +
                "CREATE TABLE history_visits (id INTEGER PRIMARY KEY, history_item INTEGER, visit_time REAL, title TEXT);");
            var reader = new IESafariDatabase(null);
            var items = (List<IESafariHistoryObject>)Call(reader, "AppendIOS8SafariHistory", path, new List<IESafariHistoryObject>());

            var root = (IESafariBookmarkObject)Call(reader, "GroupHistoryItemsByDate", items);

            // Even with no rows, grouping returns the root named History, just with no day
            // buckets.
            Assert.Equal("History", root.Name);
            Assert.Empty(root.Children);

            // A history plist with no dictionary at its root reads as no history too.
            var plist = Path.Combine(Path.GetDirectoryName(path), "History.plist");
            File.WriteAllBytes(plist, SyntheticBackup.BinaryPlist(new List<object> { "https://example.org/a" }));
            items = (List<IESafariHistoryObject>)Call(reader, "loadSafariHistory", plist);
            Assert.Empty(((IESafariBookmarkObject)Call(reader, "GroupHistoryItemsByDate", items)).Children);
        }

        /// <summary>
        /// Each case gives the export type, the header line with trailing spaces trimmed, and the
        /// start of the first row. In the text layout each column is its widest cell plus two
        /// spaces: Page Title 10+2, URL 21+2 and Visits 6+2.
        /// </summary>
        [Theory]
        [InlineData(SafariExportType.Csv, "\"Page Title\",\"URL\",\"Visits\",\"Last Visited\"", "\"Page A\",\"https://example.org/a\",\"3\",")]
        [InlineData(SafariExportType.Txt, "Page Title  URL                    Visits  Last Visited", "Page A      https://example.org/a  3       ")]
        public void HistoryExportsAsCsvAndText(SafariExportType type, string header, string firstRow)
        {
            var history = History();

            // Empty entries are kept when splitting on Environment.NewLine, so the file's final
            // newline leaves an empty last element.
            var lines = Export(t => { Set(t, "HistoryItems", history); Set(t, "ExportType", type); }, ".out").Split(new[] { Environment.NewLine }, StringSplitOptions.None);

            Assert.Equal(header, lines[0].TrimEnd());
            Assert.StartsWith(firstRow, lines[1]);
            Assert.Equal(4, lines.Length); // header, two rows, final newline
        }

        [Fact]
        public void BookmarksReadAsATreeAndExportAsHtml()
        {
            // Row 0 is the root. News holds a bookmark whose title and URL contain & and a quote,
            // Empty is a folder with nothing in it, and Plain sits at the top level.
            var path = Database("Bookmarks.db",
                "CREATE TABLE bookmarks (id INTEGER PRIMARY KEY, parent INTEGER, type INTEGER, title TEXT, url TEXT);" +
                "INSERT INTO bookmarks VALUES (0, NULL, 1, 'Root', NULL), (1, 0, 1, 'News', NULL), (2, 1, 0, 'Fish & Chips', 'https://example.org/?a=1&b=\"2\"')," +
                "(3, 0, 1, 'Empty', NULL), (4, 0, 0, 'Plain', 'https://example.org/plain');");
            // Calls the non-public bookmarks reader directly on the file.
            var root = (IESafariBookmarkObject)Call(new IESafariDatabase(null), "loadSafariBookmarks", path);

            // The root is always "Bookmarks"; a top-level folder without bookmarks is dropped.
            Assert.Equal("Bookmarks", root.Name);
            Assert.Equal(new[] { "News", "Plain" }, root.Children.Select(c => c.Name));

            var html = Export(t => Set(t, "Bookmarks", new List<IESafariBookmarkObject> { root }), ".html");

            Assert.StartsWith("<!DOCTYPE NETSCAPE-Bookmark-file-1>", html);
            Assert.Contains("<DT><H3 FOLDED>News</H3>", html);
            // & becomes &amp; and " becomes &quot;, both inside the HREF attribute and in the link
            // text.
            Assert.Contains("<DT><A HREF=\"https://example.org/?a=1&amp;b=&quot;2&quot;\">Fish &amp; Chips</A>", html);
            Assert.Contains("<DT><A HREF=\"https://example.org/plain\">Plain</A>", html);
        }

        [Fact]
        public void BookmarkReadBeforeItsFolderIsKeptInIt()
        {
            // Bookmark 1 names folder 2 as its parent but comes before it in id order, so the
            // reader meets the child before its folder.
            var path = Database("Bookmarks.db",
                "CREATE TABLE bookmarks (id INTEGER PRIMARY KEY, parent INTEGER, type INTEGER, title TEXT, url TEXT);" +
                "INSERT INTO bookmarks VALUES (0, NULL, 1, 'Root', NULL), (1, 2, 0, 'Moved', 'https://example.org/moved'), (2, 0, 1, 'New folder', NULL);");
            var root = (IESafariBookmarkObject)Call(new IESafariDatabase(null), "loadSafariBookmarks", path);

            // New folder is the root's only child, and Moved is the only item inside it.
            Assert.Equal("Moved", Assert.Single(Assert.Single(root.Children).Children).Name);
        }
    }
}
