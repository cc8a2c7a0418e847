using System;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using iExplorer.File_System_Item.Photos;
using iExplorer.Utilities;
using Xunit;

namespace iExplorer.Tests
{
    // PhotoDbReader and the album, category and asset items hold FileSystemItems, which don't load
    // under Mono; the library's rows are read here through the photo tables as the albums read them.
    public class PhotosTests
    {
        static SQLiteConnection Library(string sql)
        {
            var path = Path.Combine(Path.GetTempPath(), "ie-photos-" + Guid.NewGuid().ToString("N") + ".sqlite");
            var conn = new SQLiteConnection("Data Source=" + path);
            conn.Open();
            using (var cmd = new SQLiteCommand(sql, conn))
                cmd.ExecuteNonQuery();
            return conn;
        }

        [Fact]
        public void AssetRowsGiveTheirFilePathKindAndDatesSince2001()
        {
            // Core Data keeps dates as seconds since 2001 in TIMESTAMP columns; this library has no
            // ZKINDSUBTYPE (older iOS).
            using (var conn = Library(
                "CREATE TABLE ZASSET (Z_PK INTEGER PRIMARY KEY, ZKIND INTEGER, ZDIRECTORY VARCHAR, ZFILENAME VARCHAR, " +
                "ZUNIFORMTYPEIDENTIFIER VARCHAR, ZDATECREATED TIMESTAMP, ZMODIFICATIONDATE TIMESTAMP, ZMOMENT INTEGER);" +
                "INSERT INTO ZASSET VALUES (1, 0, 'DCIM/100APPLE', 'IMG_0001.JPG', 'public.jpeg', 600000000, 600000060.5, 7);" +
                "INSERT INTO ZASSET VALUES (2, 1, 'DCIM/100APPLE', 'IMG_0002.MOV', 'com.apple.quicktime-movie', NULL, NULL, 7);"))
            {
                var assets = conn.ReadTableToList<PhotosTables.GenericAsset>("ZASSET", "ZMOMENT = 7");

                Assert.Equal(new[] { "DCIM/100APPLE/IMG_0001.JPG", "DCIM/100APPLE/IMG_0002.MOV" }, assets.Select(a => a.Path));
                Assert.Equal(new[] { PhotosTables.GenericAsset.Kind.Photo, PhotosTables.GenericAsset.Kind.Video }, assets.Select(a => a.AssetKind).ToArray());
                Assert.Equal(new DateTime(2020, 1, 6, 10, 40, 0, DateTimeKind.Utc), assets[0].ZDATECREATED?.ToUniversalTime());
                Assert.Equal(new DateTime(2020, 1, 6, 10, 41, 0, 500, DateTimeKind.Utc), assets[0].ZMODIFICATIONDATE?.ToUniversalTime());
                Assert.Null(assets[1].ZDATECREATED);
                Assert.Null(assets[0].ZKINDSUBTYPE);
            }
        }
    }
}
