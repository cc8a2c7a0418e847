using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using iExplorer.Database_Parsing.Backups.Voice_Memos;
using iExplorer.Utilities;
using Xunit;

namespace iExplorer.Tests
{
    // The voice memo reader (VoiceMemosDatabase) needs the backup item, which doesn't load under Mono:
    // its query runs here as it runs it (read-only pooled connection, SELECT * FROM ZRECORDING, each
    // row through RowToDictionaryDT) and each row becomes the memo it makes.
    public class VoiceMemoReaderTests
    {
        static List<VoiceMemo> Read(string sql)
        {
            var db = Path.Combine(Path.GetTempPath(), "ie-memo-" + Guid.NewGuid().ToString("N") + ".db");
            using (var c = new SQLiteConnection("Data Source=" + db))
            {
                c.Open();
                using (var cmd = new SQLiteCommand(sql, c)) cmd.ExecuteNonQuery();
            }
            var memos = new List<VoiceMemo>();
            using (var connection = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(db)))
            {
                connection.Open();
                using (var command = new SQLiteCommand("SELECT * FROM ZRECORDING", connection))
                using (var reader = command.ExecuteReader())
                    while (reader.Read()) memos.Add(new DBVoiceMemo(reader.RowToDictionaryDT()));
            }
            return memos;
        }

        [Fact]
        public void RecordingsRowsGiveTitleDatePathAndLength()
        {
            var memos = Read(
                "CREATE TABLE ZRECORDING (Z_PK INTEGER PRIMARY KEY, ZLABELPRESET INTEGER, ZDATE TIMESTAMP, ZDURATION FLOAT, ZCUSTOMLABEL VARCHAR, ZPATH VARCHAR);" +
                "INSERT INTO ZRECORDING VALUES (1, 2, 600000000.5, 12.5, 'Lecture', '/var/mobile/Media/Recordings/20200106 120000.m4a');" +
                "INSERT INTO ZRECORDING VALUES (2, 2, 600000000, 3, NULL, '/var/mobile/Media/Recordings/b.m4a');" +
                "INSERT INTO ZRECORDING VALUES (3, NULL, NULL, NULL, NULL, NULL);");

            var date = new DateTime(2001, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(600000000).ToLocalTime();
            Assert.Equal("Lecture", memos[0].Title);
            Assert.Equal("Lecture", memos[0].ExportTitle);
            Assert.Equal("/Media/Recordings/20200106 120000.m4a", memos[0].Path);
            Assert.Equal(date.AddSeconds(0.5), memos[0].DateCreated);
            Assert.Equal(12.5, memos[0].Duration);
            Assert.Equal("Note", memos[1].Title);
            Assert.Equal("Note (" + date + ")", memos[1].ExportTitle);
            Assert.Equal(3.0, memos[1].Duration);
            Assert.Equal("Recording", memos[2].Title);
            Assert.Null(memos[2].DateCreated);
            Assert.Equal("", memos[2].Path);
        }

        [Fact]
        public void RecordingsWithoutTheOptionalLabelColumnsAreRecordings()
        {
            var memo = Assert.Single(Read(
                "CREATE TABLE ZRECORDING (Z_PK INTEGER PRIMARY KEY, ZDATE TIMESTAMP, ZDURATION FLOAT, ZPATH VARCHAR);" +
                "INSERT INTO ZRECORDING VALUES (1, 0, 1, '/var/mobile/Media/Recordings/a.m4a');"));

            Assert.Equal("Recording", memo.Title);
            Assert.Equal("Recording (" + new DateTime(2001, 1, 1, 0, 0, 0, DateTimeKind.Utc).ToLocalTime() + ")", memo.ExportTitle);
        }

        [Fact]
        public void AssetManifestEntryIsDatedByItsFileName()
        {
            var memo = new PListVoiceMemo("20150304 101502.m4a", null);

            Assert.Equal("/Media/Recordings/20150304 101502.m4a", memo.Path);
            Assert.Equal(new DateTime(2015, 3, 4, 10, 15, 2), memo.DateCreated);
            Assert.Equal("Recording (" + new DateTime(2015, 3, 4, 10, 15, 2) + ")", memo.ExportTitle);
        }
    }
}
