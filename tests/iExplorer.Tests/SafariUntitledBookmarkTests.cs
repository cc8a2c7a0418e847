using System.Collections.Generic;
using iExplorer.Database_Parsing.Backups.Safari;
using Xunit;

namespace iExplorer.Tests
{
    // The reader stores a NULL bookmark title as ""; the HTML export writes such a bookmark with
    // its URL as the link text.
    public class SafariUntitledBookmarkTests
    {
        [Fact]
        public void UntitledBookmarkIsWrittenWithItsUrl()
        {
            var path = SafariExportTests.Database("Bookmarks.db",
                "CREATE TABLE bookmarks (id INTEGER PRIMARY KEY, parent INTEGER, type INTEGER, title TEXT, url TEXT);" +
                "INSERT INTO bookmarks VALUES (0, NULL, 1, 'Root', NULL), (1, 0, 0, NULL, 'https://example.org/plain');");
            var root = (IESafariBookmarkObject)SafariExportTests.Call(new IESafariDatabase(null), "loadSafariBookmarks", path);

            var html = SafariExportTests.Export(t => SafariExportTests.Set(t, "Bookmarks", new List<IESafariBookmarkObject> { root }), ".html");

            Assert.Contains("<DT><A HREF=\"https://example.org/plain\">https://example.org/plain</A>", html);
        }
    }
}
