/*
 * Tests the update dialog against a local HTTP server. Each test serves an update file and drives
 * the dialog through checkUrlForUpdate or manualUpdateCheck. Dialog buttons are pressed by
 * Modal.ClickWhenShown once the form appears. Modal.Run closes any message box and returns its
 * text, so the tests can check both the dialog's fields and the messages shown. Settings are reset
 * before and after each test, because the skipped version and the check-on-start choice are kept
 * there between runs.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using BriviTor;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;
using Settings = BriviTor.Properties.Settings;

namespace Dialogs.Tests
{
    [Collection("dialogs")]
    public class UpdaterTests : IDisposable
    {
        // Under the test host, Mono takes the product name and version from the library that asks: BriviTor 1.0.0.0.
        readonly LocalServer server = new LocalServer();

        /// <summary>
        /// Reset first, so a version skipped or a box unchecked by an earlier test cannot hide the
        /// dialog here.
        /// </summary>
        public UpdaterTests() { Settings.Default.Reset(); }

        public void Dispose() { server.Dispose(); Settings.Default.Reset(); }

        string UpdateFile(string version, string download = "")
        {
            // The first line is the version, the second the download link (empty when none), and
            // the rest are the notes; the test at 701 expects exactly those last lines in the
            // notes box.
            return server.Serve("upgrade.txt", version + "\n" + download + "\n- Faster start\n- Fewer crashes\n");
        }

        [Fact]
        public void NewerVersion_ShowsTheNotesAndTheVersionMessage_CancelClosesIt()
        {
            string url = UpdateFile("2.0.0.0", server.Url + "Setup.zip");
            var updater = Updater.New();
            string notes = null, message = null;
            // The texts are read in Shown, while the form is up and before the click queued by
            // ClickWhenShown runs.
            updater.Shown += (s, e) => { notes = updater.TextBox1.Text; message = updater.TextBox2.Text; };
            Modal.ClickWhenShown(updater, updater.btn_cancel);

            // Modal.Run keeps a timer ticking, so a message box is closed instead of blocking the
            // test.
            Modal.Run(() => updater.checkUrlForUpdate(url));

            Assert.True(updater.b_updateAvailable);
            Assert.Equal("- Faster start\n- Fewer crashes\n", notes);
            Assert.Contains("(version :1.0.0.0)", message);
            Assert.Contains("Version 2.0.0.0 is the current version", message);
            Assert.Equal(DialogResult.Cancel, updater.DialogResult);
            Assert.False(updater.shouldCloseProgram);
        }

        [Fact]
        public void OlderVersion_ShowsNothing()
        {
            string url = UpdateFile("0.9.9.9");
            var updater = Updater.New();
            bool shown = false;
            // Closing in Shown keeps the test from hanging if the dialog appears anyway.
            updater.Shown += (s, e) => { shown = true; updater.Close(); };

            updater.checkUrlForUpdate(url);

            Assert.False(shown);
            Assert.False(updater.b_updateAvailable);
        }

        [Fact]
        public void SkipThisVersion_IsRemembered_UntilAManualCheck()
        {
            string url = UpdateFile("2.0.0.0");
            var first = Updater.New();
            Modal.ClickWhenShown(first, first.btn_skipVersion);
            first.checkUrlForUpdate(url);
            // Reload drops unsaved values, so the assert passes only if the skip was saved.
            Settings.Default.Reload();
            Assert.Equal("2.0.0.0", Settings.Default.skipVersionNumber);

            var second = Updater.New();
            bool shown = false;
            second.Shown += (s, e) => { shown = true; second.Close(); };
            // The same version, now skipped, shows no dialog.
            second.checkUrlForUpdate(url);
            Assert.False(shown);

            var manual = Updater.New();
            Modal.ClickWhenShown(manual, manual.btn_cancel);
            // A manual check ignores the skipped version: it still reports an update and shows the
            // dialog, which is cancelled, with no message box.
            var messages = Modal.Run(() => Assert.True(manual.manualUpdateCheck(url)));
            Assert.Empty(messages);
        }

        [Fact]
        public void ManualCheck_UpToDate_SaysSo()
        {
            string url = UpdateFile("1.0.0.0");
            bool available = true;

            var messages = Modal.Run(() => available = Updater.New().manualUpdateCheck(url));

            Assert.False(available);
            Assert.Equal(new[] { "Version: 1.0.0.0 of BriviTor is up to date" }, messages);
        }

        [Fact]
        public void ManualCheck_FileCannotBeRead_SaysTheCheckFailed()
        {
            var messages = Modal.Run(() => Assert.False(Updater.New().manualUpdateCheck(server.Url + "missing.txt")));

            Assert.Equal(new[] { "Failed downloading update file.Check internet connection!" }, messages);
        }

        [Fact]
        public void NewerVersionIsAvailable_ComparesWithThisVersion_FalseWhenTheFileCannotBeRead()
        {
            Assert.True(Updater.newerVersionIsAvailable(UpdateFile("1.0.0.10")));
            Assert.False(Updater.newerVersionIsAvailable(UpdateFile("1.0.0.0")));
            // A 404 gives false rather than an exception.
            Assert.False(Updater.newerVersionIsAvailable(server.Url + "missing.txt"));
        }

        [Fact]
        public void CheckOnStartBox_IsRemembered()
        {
            var updater = Updater.New();
            Assert.True(updater.shouldCheckForUpdatesOnStart());

            // The test never saves, so the reload below sees false only if unchecking the box
            // saved it.
            updater.CheckBox1.Checked = false;

            Settings.Default.Reload();
            var next = Updater.New();
            Assert.False(next.shouldCheckForUpdatesOnStart());
            Assert.False(next.CheckBox1.Checked);
        }

        [Fact]
        public void DownloadNow_TakesTheExeOutOfTheZip_StartsIt_AndAsksTheProgramToClose()
        {
            // A fresh name per run keeps a marker left from an earlier run from passing the check.
            string name = "Setup-" + Guid.NewGuid().ToString("N");
            string marker = Path.Combine(Path.GetTempPath(), name + ".ran");
            string exe = Path.Combine(Path.GetTempPath(), name + ".exe");
            string zip = Path.Combine(Path.GetTempPath(), name + ".zip");
            try
            {
                url(name, marker, out string updateUrl);
                var updater = Updater.New();
                Modal.ClickWhenShown(updater, updater.btn_downloadNow);

                var messages = Modal.Run(() => updater.checkUrlForUpdate(updateUrl));

                Assert.Empty(messages);
                Assert.True(updater.shouldCloseProgram);
                // The installer runs as its own process, so poll for its marker for up to 100 ×
                // 100 ms = 10 s.
                for (int i = 0; i < 100 && !File.Exists(marker); i++)
                    Thread.Sleep(100);
                Assert.True(File.Exists(marker), "the extracted installer did not run");
            }
            finally
            {
                // File.Delete does nothing for a file that is not there, so this cleanup holds
                // whichever step failed.
                foreach (string f in new[] { marker, exe, zip })
                    File.Delete(f);
            }
        }

        // Serves a zip holding a note and an installer that leaves the marker file when it runs.
        void url(string name, string marker, out string updateUrl)
        {
            string source = Path.Combine(Path.GetTempPath(), name + "-src.exe");
            // Compiles a tiny program whose Main only writes the marker, so the test can tell the
            // extracted file was run.
            var compiled = new Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(
                new System.CodeDom.Compiler.CompilerParameters { GenerateExecutable = true, OutputAssembly = source },
                "class Setup { static void Main() { System.IO.File.WriteAllText(@\"" + marker + "\", \"ran\"); } }");
            Assert.Empty(compiled.Errors);
            var bytes = new MemoryStream();
            using (var zip = new ZipOutputStream(bytes))
            {
                // A non-executable entry comes first, so taking the first entry would not pass.
                zip.PutNextEntry(new ZipEntry("readme.txt"));
                zip.Write(new byte[] { 65 }, 0, 1);
                zip.PutNextEntry(new ZipEntry(name + ".exe"));
                byte[] exe = File.ReadAllBytes(source);
                zip.Write(exe, 0, exe.Length);
            }
            File.Delete(source);
            updateUrl = UpdateFile("2.0.0.0", server.Serve(name + ".zip", bytes.ToArray()));
        }

        [Fact]
        public void DownloadNow_BrokenLink_SaysSo_AndTheProgramGoesOn()
        {
            string url = UpdateFile("2.0.0.0", server.Url + "gone.zip");
            var updater = Updater.New();
            Modal.ClickWhenShown(updater, updater.btn_downloadNow);

            var messages = Modal.Run(() => updater.checkUrlForUpdate(url));

            // Two boxes in order: the save error carrying the 404, then the failed-download
            // message.
            Assert.Equal(2, messages.Count);
            Assert.StartsWith("Unable to save Updated Version", messages[0]);
            Assert.Contains("404", messages[0]);
            Assert.Equal("Failed downloading update file.Check internet connection!", messages[1]);
            Assert.False(updater.shouldCloseProgram);
            // After the failure no Downloader form is left open.
            Assert.DoesNotContain(Application.OpenForms.Cast<Form>(), form => form is Downloader);
        }
    }
}
