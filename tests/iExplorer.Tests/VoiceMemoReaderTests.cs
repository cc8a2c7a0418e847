using System;
using iExplorer.Database_Parsing.Backups.Voice_Memos;
using Xunit;

namespace iExplorer.Tests
{
    // The voice memo reader (VoiceMemosDatabase) needs the backup item, which doesn't load under Mono:
    // an entry of the recordings' asset manifest becomes the memo the reader makes of it.
    public class VoiceMemoReaderTests
    {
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
