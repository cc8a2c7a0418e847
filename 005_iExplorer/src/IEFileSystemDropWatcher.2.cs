/*
 * Detects drags from the app into Windows Explorer through marker files. For every ready fixed
 * drive, a FileSystemWatcher looks for files with the marker name anywhere under that drive's
 * root. When a marker changes, the handler reads an integer hash code from it, deletes it, finds
 * the matching item, and queues a copy of that item into the directory two levels above the
 * marker. The watchers are created once, when the shared instance is first requested.
 */
using System;
using System.Threading;
using System.Windows;
using System.IO;
using System.Runtime.InteropServices;
using iExplorer.Actions;

/* IEFileSystemDropWatcher
 * This class sets up a FileSystemWatcher to monitor internally generated drag and drops
 * and will kick off the appropriate actions when the changes are observed
 */

namespace iExplorer
{
    class IEFileSystemDropWatcher
    {
        static IEFileSystemDropWatcher _sharedInstance = null;
        public static IEFileSystemDropWatcher SharedInstance
        {
            get
            {
                if(_sharedInstance == null)
                {
                    _sharedInstance = new IEFileSystemDropWatcher();
                }
                return _sharedInstance;
            }
        }

        /// <summary>
        /// The watchers filter on this exact file name only.
        /// </summary>
        public const string FSW_DRAG_NAME = "iedrag.iexplorer-temp";

        [DllImport("shell32.dll", EntryPoint = "SHChangeNotify")]
        private static extern void SHChangeNotify(HChangeNotifyEventID wEventId, HChangeNotifyFlags uFlags, IntPtr dwItem1, IntPtr dwItem2);

        #region Constructors
        private IEFileSystemDropWatcher()
        {
            setupFSMs();
        }
        #endregion

        private void setupFSMs()
        {
            DriveInfo[] allDrives = DriveInfo.GetDrives();
            foreach(DriveInfo di in allDrives)
            {
                if(di.DriveType == DriveType.Fixed && di.IsReady)
                {
                    try
                    {
                        // Watching the drive root with IncludeSubdirectories catches the marker
                        // wherever it lands on that drive. A drive whose watcher fails to set up
                        // is logged and skipped.
                        FileSystemWatcher fsw = new FileSystemWatcher(di.RootDirectory.FullName, FSW_DRAG_NAME);
                        fsw.Changed += new FileSystemEventHandler(fsw_Changed);
                        fsw.IncludeSubdirectories = true;
                        fsw.EnableRaisingEvents = true;
                    }
                    catch(Exception ex)
                    {
                        TorriVo.LogViewer.LogEvent("Error setting up FileSystemWatcher: " + ex.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Runs on a watcher's event thread, not the UI thread. The outer catch swallows every
        /// failure, so a bad marker does not throw out of the event.
        /// </summary>
        void fsw_Changed(object sender, FileSystemEventArgs e)
        {
            try
            { 
                string idFilePath = e.FullPath;
                // The 500 ms pause gives the writer time to finish. A marker that is empty or
                // already gone after the pause is ignored.
                Thread.Sleep(500); // wait for writing thread to complete writing
                FileInfo idFileInfo = new FileInfo(idFilePath);
                if(idFileInfo.Exists && idFileInfo.Length > 0)
                {
                    // file might have already been removed and thus not be readable
                    int sourceFSIHash = 0;
                    try
                    {
                        // If the file text is not an integer, the hash stays 0 and the lookup
                        // below runs with 0.
                        sourceFSIHash = int.Parse(File.ReadAllText(idFilePath));
                    }
                    catch(Exception)
                    {

                    }
                    // in either case, remove the file
                    try
                    {
                        // The marker is deleted whether or not parsing succeeded.
                        File.Delete(idFilePath);

                    }
                    catch(Exception)
                    {

                    }

                    IEFileSystemItem fsi = IEFileSystemItem.FSIWithHashCode(sourceFSIHash);
                    if(fsi != null)
                    {
                        // Goes up two levels. For C:\Users\a\Desktop\tmp\iedrag.iexplorer-temp,
                        // the first call gives C:\Users\a\Desktop\tmp and the second gives
                        // C:\Users\a\Desktop, which becomes the copy target.
                        string destinationPath = Path.GetDirectoryName(Path.GetDirectoryName(idFilePath));
                        IELocalFSI parentFSI = new IELocalFSI(null, destinationPath, true, true);
                        // The source item's children are loaded before the copy action is created
                        // from it.
                        fsi.LoadChildrenIfNeeded();
                        IEAction.AddCopyActionWithSourceFSI(fsi, parentFSI);
                    }
                }
            }
            catch(Exception)
            {

            }
        }
    }
}
