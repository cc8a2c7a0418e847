using System;
using System.Windows.Forms;

// Example caller of the BriviTor updater: checks the update file at the address given on the
// command line as a program does on start, or as its "Check for updates" menu does with "manual".
static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.WriteLine("usage: BriviTorExample.exe UPDATE_FILE_URL [manual]");
            return;
        }
        Application.EnableVisualStyles();
        BriviTor.Updater updater = BriviTor.Updater.New();
        if (args.Length > 1 && args[1] == "manual")
            Console.WriteLine("update available: " + updater.manualUpdateCheck(args[0]));
        else if (updater.shouldCheckForUpdatesOnStart())
        {
            updater.checkUrlForUpdate(args[0]);
            Console.WriteLine(updater.shouldCloseProgram ? "closing for the update" : "update available: " + updater.b_updateAvailable);
        }
        else
            Console.WriteLine("the check on start is off");
    }
}
