/*
 * Builds an NSKeyedArchiver archive by hand with SyntheticBackup.BinaryPlist and decodes it with
 * the app's keyed unarchiver into a voicemail transcript. The test checks the transcript text, its
 * single segment, and that segment's substring, confidence and range. Every Uid in the $objects
 * list points at an entry by position, so the list's order is part of the data.
 */
using System.Collections.Generic;
using iExplorer.Database_Parsing.Backups.Voicemail;
using Xunit;
using Uid = iExplorer.Tests.SyntheticBackup.Uid;

namespace iExplorer.Tests
{
    public class VoicemailTranscriptTests
    {
        /// <summary>
        /// A class entry as keyed archives store one: the class name and its class chain up to
        /// NSObject.
        /// </summary>
        static Dictionary<string, object> Class(string name) => new Dictionary<string, object> { { "$classname", name }, { "$classes", new List<object> { name, "NSObject" } } };

        [Fact]
        public void TranscriptArchiveDecodesWithItsSegments()
        {
            // Every Uid(n) refers to entry n here. Entry 0 is the "$null" placeholder and entry 1
            // the transcript that $top's root points at. Entries 9 to 12 form the NSValue range
            // with location 0 and length 4.
            var objects = new List<object>
            {
                "$null",
                new Dictionary<string, object> { { "$class", new Uid(2) }, { "transcriptionString", new Uid(3) }, { "segments", new Uid(4) } },
                Class("VMVoicemailTranscript"),
                "Call me back",
                new Dictionary<string, object> { { "NS.objects", new List<object> { new Uid(5) } }, { "$class", new Uid(6) } },
                new Dictionary<string, object> { { "$class", new Uid(7) }, { "substring", new Uid(8) }, { "confidence", 0.875f }, { "substringRange", new Uid(9) } },
                Class("NSArray"),
                Class("VMVoicemailTranscriptSegment"),
                "Call",
                new Dictionary<string, object> { { "$class", new Uid(10) }, { "NS.special", 4 }, { "NS.rangeval.location", new Uid(11) }, { "NS.rangeval.length", new Uid(12) } },
                Class("NSValue"),
                0,
                4
            };
            var archive = SyntheticBackup.BinaryPlist(new Dictionary<string, object>
            {
                { "$archiver", "NSKeyedArchiver" }, { "$version", 100000 }, { "$top", new Dictionary<string, object> { { "root", new Uid(1) } } }, { "$objects", objects }
            });

            // Decoded under a culture that writes "0,875": plist reals are read the same everywhere.
            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            VMVoicemailTranscript transcript;
            try { transcript = Lib.KeyedUnarchiver.UnarchiveObject<VMVoicemailTranscript>(archive); }
            finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }

            Assert.Equal("Call me back", transcript.TranscriptionString);
            var segment = Assert.Single(transcript.Segments);
            Assert.Equal("Call", segment.Substring);
            Assert.Equal(0.875f, segment.Confidence);
            Assert.Equal(0, segment.SubstringRange.Location);
            Assert.Equal(4, segment.SubstringRange.Length);
        }
    }
}
