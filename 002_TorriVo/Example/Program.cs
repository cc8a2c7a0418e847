using System;
using System.IO;
using System.Windows.Forms;
using TorriVo;

// Example caller of the TorriVo crash reporter: an error while reading a settings file reaches the
// program's handler, which shows the crash dialog. The report server's address is the first
// argument; with an update file's address as the second, the dialog also checks for a newer version.
static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.WriteLine("usage: TorriVoExample.exe REPORT_URL [UPDATE_FILE_URL]");
            return;
        }
        Application.EnableVisualStyles();
        CrashReporter.BugReportURI = args[0];
        LogViewer.LogEvent("Example started");
        try
        {
            LoadSettings(Path.Combine(Path.GetTempPath(), "no-such-folder", "settings.xml"));
        }
        catch (Exception ex)
        {
            LogViewer.LogException(ex);
            if (args.Length > 1)
            {
                CrashReporter.SpawnCrashDialog(ex, args[1]);
                CrashReporter.SharedInstance.ShowDialog();
            }
            else
                new CrashReporter(ex).ShowDialog();
        }
    }

    static void LoadSettings(string path)
    {
        try
        {
            File.ReadAllText(path);
        }
        catch (IOException e)
        {
            throw new InvalidOperationException("The settings could not be loaded.", e);
        }
    }
}
