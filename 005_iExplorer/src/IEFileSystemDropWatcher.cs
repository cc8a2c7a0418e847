/*
 * Watches every fixed, ready drive for a marker file named FSW_DRAG_NAME and, when one changes,
 * copies an item to a path derived from the marker. The marker holds an integer hash code.
 * fsw_Changed reads that code, deletes the marker, finds the matching FileSystemItem and starts a
 * merging copy. A single instance is created through SharedInstance, and its private constructor
 * sets up the watchers.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;

using iExplorer.Tasks;
using iExplorer.Utilities;

namespace iExplorer
{
  public class IEFileSystemDropWatcher
  {
    public const string FSW_DRAG_NAME = "iedrag.iexplorer-temp";

    [DllImport("shell32.dll", EntryPoint = "SHChangeNotify")]
    private static extern void SHChangeNotify(HChangeNotifyEventID wEventId, HChangeNotifyFlags uFlags, IntPtr dwItem1, IntPtr dwItem2);

    /// <summary>
    /// LogActive is fixed to false, so Log prints nothing.
    /// </summary>
    public static bool LogActive => false;
    public static void Log(string str)
    {
      if (LogActive)
        Console.WriteLine(str);
    }

    private IEFileSystemDropWatcher()
    {
      setupFSMs();
    }

    private void setupFSMs()
    {
      Log("setupFSMs");
      // Drives
      var drives = DriveInfo.GetDrives().Where(x => x.DriveType == DriveType.Fixed && x.IsReady);
      foreach (var drive in drives)
      {
        // Each drive has its own try, so a failing watcher is reported to BugTracker and the
        // remaining drives still get one.
        try
        {
          var fsw              = new System.IO.FileSystemWatcher(drive.RootDirectory.FullName, FSW_DRAG_NAME);
          fsw.Changed         += fsw_Changed;
          fsw.IncludeSubdirectories = true;
          fsw.EnableRaisingEvents   = true;
        }
        catch (Exception e)
        {
          BugTracker.CaptureException(e);
        }
      }
    }

    private void fsw_Changed(object sender, FileSystemEventArgs e)
    {
      try
      {
        string filePath = e.FullPath;
        // Blocks the thread raising the event for 500 ms before the marker is read.
        Thread.Sleep(500);
        Log("fsw_changed: " + e.FullPath);
        FileInfo fi = new FileInfo(filePath);
        // Empty or vanished markers are skipped. Because the marker is deleted below, later
        // Changed events for the same file find it gone and do nothing.
        if (fi.Exists && fi.Length > 0)
        {
          int hashCode = 0;
          try {
            // If the text is not an integer, hashCode stays 0 and the lookup still runs with 0.
            hashCode = Int32.Parse(File.ReadAllText(filePath));  
          } catch (Exception ex) {
            Log("fsw_changed: " + ex.Message);
          }
          try
          {
            File.Delete(filePath);
          }
          catch (Exception ex)
          {
            Log("fsw_changed: " + ex.Message);
          }
          FileSystemItem src = FileSystemItem.FSIWithHashCode(hashCode);
          Log("fsw_changed: src = " + src?.DisplayPath);
          if (src != null)
          {
            // The destination comes from applying DirectoryPath twice to the marker's path.
            string dstPath = filePath.DirectoryPath().DirectoryPath();

            var dst = new IELocalFSI(null, dstPath, true, true);
            src.LoadChildrenTask?.StartAndWait();
            UserActionCopy uac = new UserActionCopy(src, null, dst);
            uac.DirectoryExistsAction = DirectoryExistsBehavior.merge;
            uac.Start();
          }
        }
        Log("fsw_changed:  finished");
      }
      catch (Exception ex)
      {
        Log("fsw_changed: " + ex.Message);
      }
    }

    public static IEFileSystemDropWatcher SharedInstance { get; } = new IEFileSystemDropWatcher();

  }
}
