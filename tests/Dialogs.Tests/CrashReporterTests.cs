/*
 * Tests the crash dialog. Each test builds it from a nested exception, finds its controls by name
 * and drives it modally against a LocalServer that records what is posted to it. The constructor
 * moves the process's current directory into a fresh temporary folder and points
 * CrashReporter.BugReportURI at the server. Dispose restores the directory, deletes the folder and
 * stops the server. The "dialogs" collection makes xUnit run these tests one after another, which
 * they need because they change the current directory and CrashReporter's static state.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using TorriVo;
using Xunit;

namespace Dialogs.Tests
{
    [Collection("dialogs")]
    public class CrashReporterTests : IDisposable
    {
        readonly LocalServer server = new LocalServer();
        /// <summary>
        /// Field initializers run before the constructor body, so this holds the directory from
        /// before the constructor changes it.
        /// </summary>
        readonly string savedDirectory = Environment.CurrentDirectory;
        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own folder: the "N"
        /// format gives 32 hex digits with no hyphens.
        /// </summary>
        readonly string workDirectory = Path.Combine(Path.GetTempPath(), "crash-" + Guid.NewGuid().ToString("N"));

        public CrashReporterTests()
        {
            // The error log goes under Errors in the current directory.
            Directory.CreateDirectory(workDirectory);
            Environment.CurrentDirectory = workDirectory;
            CrashReporter.BugReportURI = server.Url + "report";
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = savedDirectory;
            Directory.Delete(workDirectory, true);
            server.Dispose();
        }

        /// <summary>
        /// Really throwing the exceptions gives the outer one a StackTrace, which is null on an
        /// exception that was never thrown. The IOException becomes its inner exception, reported
        /// as "Message #1".
        /// </summary>
        static Exception Thrown()
        {
            try
            {
                try { throw new IOException("disk gone"); }
                catch (IOException e) { throw new InvalidOperationException("could not save", e); }
            }
            catch (Exception e) { return e; }
        }

        /// <summary>
        /// Searches all nested controls; Single fails the test if the name is missing or repeated.
        /// </summary>
        static T Find<T>(Form form, string name) where T : Control { return (T)form.Controls.Find(name, true).Single(); }

        static string Row(Form form, string list, string key)
        {
            // The first column holds the key and SubItems[1] holds its value.
            return Find<ListView>(form, list).Items.Cast<ListViewItem>().Single(i => i.Text == key).SubItems[1].Text;
        }

        [Fact]
        public void Dialog_IsFilledFromTheException()
        {
            LogViewer.LogEvent("**Device connected**");
            Exception ex = Thrown();
            // The cast to uint keeps the count positive after TickCount passes int.MaxValue.
            // Taking it before the dialog is built gives a lower bound. For example, 90,061,000 ms
            // gives 90061 s, which is 1 Days 1 Hours 1 Mins 1 Secs.
            long bootSecs = (uint)Environment.TickCount / 1000;

            var dialog = new CrashReporter(ex);

            Assert.StartsWith("TorriVo has run into a problem", Find<Label>(dialog, "labelInfo").Text);
            Assert.Equal("1.0.0.0", Row(dialog, "lv_General", "Version"));
            Assert.Equal("System.InvalidOperationException", Row(dialog, "lv_Exception", "Type #0"));
            Assert.Equal("could not save", Row(dialog, "lv_Exception", "Message #0"));
            Assert.Equal("disk gone", Row(dialog, "lv_Exception", "Message #1"));
            Assert.Equal(ex.StackTrace, Find<TextBox>(dialog, "textBoxStackTrace").Text);
            Assert.Contains("**Device connected**", Find<TextBox>(dialog, "textBoxEventLog").Text);
            // Uptimes are given in whole units, none rounded up.
            var up = Regex.Match(Row(dialog, "lv_General", "System Uptime"), @"^(\d+) Days (\d+) Hours (\d+) Mins (\d+) Secs$").Groups.Cast<Group>().Skip(1).Select(g => long.Parse(g.Value)).ToArray();
            // Recombines the four parts into seconds, so 1/1/1/1 gives ((24+1)*60+1)*60+1 = 90061.
            // The result must lie between the counts read before and after the dialog was built.
            Assert.InRange(((up[0] * 24 + up[1]) * 60 + up[2]) * 60 + up[3], bootSecs, (uint)Environment.TickCount / 1000);
            var cpu = Regex.Match(Row(dialog, "lv_General", "Program Uptime"), @"^(\d+) hours (\d+) mins (\d+) secs$").Groups.Cast<Group>().Skip(1).Select(g => long.Parse(g.Value)).ToArray();
            // Program Uptime is checked against the process's processor time, not wall time, and
            // its minutes and seconds must each stay below 60.
            Assert.True(cpu[1] < 60 && cpu[2] < 60 && (cpu[0] * 60 + cpu[1]) * 60 + cpu[2] <= System.Diagnostics.Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds);
        }

        [Fact]
        public void Send_WritesTheErrorLog_AndUploadsIt()
        {
            var dialog = new CrashReporter(Thrown());
            Find<TextBox>(dialog, "textBoxUserName").Text = "Ann";
            // The click is arranged before ShowDialog, because ShowDialog blocks until the dialog
            // closes.
            Modal.ClickWhenShown(dialog, Find<Button>(dialog, "buttonSend"));

            var messages = Modal.Run(() => dialog.ShowDialog());

            Assert.Equal(new[] { "The bug report was sent successfully. Thank you!" }, messages);
            Assert.False(dialog.Visible);
            string post = server.Posts.Single();
            Assert.StartsWith("multipart/form-data; boundary=", server.PostContentType);
            Assert.Contains("name=\"applicationName\";\r\n\r\nTorriVo", post);
            string file = Regex.Match(post, "name=\"crashLog\"; filename=\"([^\"]+)\"").Groups[1].Value;
            Assert.Matches(@"^\d{4}_\d\d_\d\d_\d{6}\.txt$", Path.GetFileName(file));
            Assert.Equal(Path.Combine(workDirectory, "Errors"), Path.GetDirectoryName(file));
            string log = File.ReadAllText(file);
            Assert.StartsWith("User's name: Ann", log);
            Assert.Contains("Message #1: disk gone", log);
            // The whole log file appears in the upload, so the server receives the file as
            // written.
            Assert.Contains(log, post);
        }

        [Fact]
        public void Send_EndsTheBodyWithTheClosingBoundary()
        {
            var dialog = new CrashReporter(Thrown());
            Modal.ClickWhenShown(dialog, Find<Button>(dialog, "buttonSend"));

            Modal.Run(() => dialog.ShowDialog());

            // The boundary is read back from the Content-Type header. A multipart body must end
            // with CRLF, "--", the boundary, "--" and CRLF.
            string boundary = server.PostContentType.Substring("multipart/form-data; boundary=".Length);
            Assert.EndsWith("\r\n--" + boundary + "--\r\n", server.Posts.Single());
        }

        [Fact]
        public void Send_ServerFails_SaysItWasNotSent_AndLogsWhy()
        {
            server.PostStatus = 500;
            var dialog = new CrashReporter(Thrown());
            Modal.ClickWhenShown(dialog, Find<Button>(dialog, "buttonSend"));

            var messages = Modal.Run(() => dialog.ShowDialog());

            Assert.Equal(new[] { "The bug report could not be sent. Please try again later." }, messages);
            // The failed upload is written to the shared event log.
            Assert.Contains("[0] System.Net.WebException", LogViewer.SharedInstance.EventLogText());
        }

        [Fact]
        public void DontSend_ClosesWithoutWritingOrSending()
        {
            var dialog = new CrashReporter(Thrown());
            Modal.ClickWhenShown(dialog, Find<Button>(dialog, "buttonDontSend"));

            Assert.Equal(DialogResult.Cancel, dialog.ShowDialog());

            Assert.Empty(server.Posts);
            // The work folder starts empty, so the absence of Errors shows that no log was
            // written.
            Assert.False(Directory.Exists(Path.Combine(workDirectory, "Errors")));
        }

        [Fact]
        public void WithAnUpgradeUrl_ANewerVersionIsOfferedThroughTheUpdater()
        {
            // The served text is a version line, a blank line and then the notes, which are
            // expected in the updater's text box.
            string url = server.Serve("upgrade.txt", "2.0.0.0\n\n- Fixes the crash\n");
            // Resets the settings so the updater starts from their defaults rather than from
            // values left by other tests.
            BriviTor.Properties.Settings.Default.Reset();
            string notes = null;
            try
            {
                CrashReporter.SpawnCrashDialog(Thrown(), url);
                var dialog = CrashReporter.SharedInstance;

                // The callback receives each form that is shown. Only the Updater is acted on: its
                // notes are read and it is cancelled.
                var messages = Modal.Run(() => dialog.ShowDialog(), form =>
                {
                    var updater = form as BriviTor.Updater;
                    if (updater == null) return;
                    notes = updater.TextBox1.Text;
                    updater.btn_cancel.PerformClick();
                });

                Assert.Equal(new[] { "TorriVo ran into an unexpected error, but a newer version is available that may fix it." }, messages);
                Assert.Equal("- Fixes the crash\n", notes);
                Assert.False(dialog.Visible);
            }
            finally
            {
                // The address stays for later dialogs: take it away again.
                CrashReporter.SpawnCrashDialog(new Exception(), null);
            }
        }
    }
}
