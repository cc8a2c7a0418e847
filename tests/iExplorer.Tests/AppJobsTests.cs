using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Humanizer;
using iExplorer.Lib;
using iExplorer.ReleaseNotes;
using iExplorer.Utilities;
using Newtonsoft.Json;
using SharpRaven.Data;
using Xunit;

namespace iExplorer.Tests
{
    /// <summary>
    /// The rules the release notes page, the low disk space warning and error reporting rest on.
    /// </summary>
    public class AppJobsTests
    {
        [Fact]
        public void ReleaseNotesParseAsThePageReadsThem()
        {
            const string json = "[{\"version_string\":\"4.2.1\",\"code_name\":\"Crab\",\"published_at\":\"2019-03-04T10:00:00Z\"," +
                "\"legacy_version_description\":null,\"app_changes\":[{\"app_version_id\":7,\"description\":\"Faster exports\",\"change_type\":\"bug_fix\"}]}," +
                "{\"version_string\":\"3.9\",\"legacy_version_description\":\"Older notes\",\"app_changes\":[]}]";

            // ReleaseNotesControl reads the downloaded list with the same call.
            var versions = JsonConvert.DeserializeObject<List<AppVersion>>(json);

            Assert.Equal(2, versions.Count);
            Assert.Equal(new System.Version(4, 2, 1), versions[0].Version);
            Assert.Equal(2019, versions[0].PublishedAt.Value.Year);
            Assert.False(versions[0].HasLegacyVersionDescription);
            Assert.Equal(7, versions[0].AppChanges[0].app_version_id);
            Assert.Equal("Bug Fix", versions[0].AppChanges[0].ChangeTypeStr);
            Assert.Null(versions[1].PublishedAt);
            Assert.True(versions[1].HasLegacyVersionDescription);
        }

        [Fact]
        public void DiskSpaceIsLowUnderOneGigabyteAndFullUnderOneHundredMegabytes()
        {
            var monitor = new LowDiskSpaceMonitor();
            var changed = new List<string>();
            monitor.PropertyChanged += (s, e) => changed.Add(e.PropertyName);
            Assert.False(monitor.DiskSpaceIsLow);

            monitor.AvailableDiskSpace = 900.Megabytes();
            Assert.True(monitor.DiskSpaceIsLow);
            Assert.False(monitor.DiskIsFull);
            Assert.Contains(nameof(LowDiskSpaceMonitor.DiskSpaceIsLow), changed);

            monitor.AvailableDiskSpace = 99.Megabytes();
            Assert.True(monitor.DiskIsFull);

            monitor.AvailableDiskSpace = 2.Gigabytes();
            Assert.False(monitor.DiskSpaceIsLow);
        }

        [Fact]
        public void AnErrorReportReachesTheLogWithItsLevel()
        {
            var log = new StringWriter();
            var listener = new TextWriterTraceListener(log);
            Trace.Listeners.Add(listener);
            try
            {
                new InvalidOperationException("device went away").CaptureException(ErrorLevel.Warning);
                BugTracker.CaptureException(new IOException("disk"), "Copy failed", ErrorLevel.Error, "file.txt");
                listener.Flush();
            }
            finally { Trace.Listeners.Remove(listener); }

            Assert.Contains("[Warning] System.InvalidOperationException: device went away", log.ToString());
            Assert.Contains("[Error] Copy failed: System.IO.IOException: disk file.txt", log.ToString());
        }
    }
}
