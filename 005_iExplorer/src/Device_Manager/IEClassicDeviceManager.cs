using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

/* IEClassicDeviceManager
 * This class is repsonsible for doing all of the device connection and disconnection work
 * as well as the associated iTunes setup, if necessary
 */


namespace iExplorer.Device_Manager
{
    
    /// <summary>
    /// Singleton that tracks removable drives recognised as players, keyed by root directory name
    /// such as "E:\".
    /// </summary>
    class IEClassicDeviceManager
    {
        private enum DriveCountChange
        {
            NoChange,
            DriveAdded,
            DriveRemoved,
        }
        private const string ITUNES_LIBRARY_ITDB_PATH = @"iPod_Control\iTunes\iTunes Library.itlp\Library.itdb";
        private const string ITUNES_DIRECTORORY_PATH = @"iPod_Control\iTunes";
        private const string ITUNES_PREFS_PATH_ON_DEVICE = @"iPod_Control\iTunes\iTunesPrefs";
        /// <summary>
        /// Root names of drives already announced to the UI; a drive is listed only once until its
        /// root vanishes from the system drive list.
        /// </summary>
        private List<string> ConnectedClassicDeviceDrives;

        static IEClassicDeviceManager _sharedInstance = null;
        /// <summary>
        /// Lazy singleton with no locking; the first call also scans drives from the constructor.
        /// </summary>
        public static IEClassicDeviceManager SharedInstance()
        {
            if (_sharedInstance == null)
            {
                _sharedInstance = new IEClassicDeviceManager();
            }
            return _sharedInstance;
        }


        /// <summary>
        /// Last observed drive count, shared across instances; starts at zero, so the first
        /// comparison reports an added drive whenever any drive exists.
        /// </summary>
        static int numberOfConnectedDrives;

        #region Constructors
        private IEClassicDeviceManager()
        {
            ConnectedClassicDeviceDrives = new List<string>();

            // Picks up players already attached before any drive-change notification arrives.
            HandleDriveConnected();
        }
        #endregion

        #region Public interface
        /// <summary>
        /// Scans every ready removable drive not yet tracked; only drives holding the iTunes
        /// directory become device items.
        /// </summary>
        public void HandleDriveConnected()
        {
            System.IO.DriveInfo[] allDrives = DriveInfo.GetDrives();

            foreach (System.IO.DriveInfo di in allDrives)
            {
                if (di.IsReady && di.DriveType == System.IO.DriveType.Removable && !ConnectedClassicDeviceDrives.Contains(di.RootDirectory.Name))
                {
                    //handle iTunes prefs for disk mode support

                    // Get the Device prefs file, read it into memory and modify it to support disk mode
                    EnableDiskModeIfNeeded(di);

                    string path = Path.Combine(di.RootDirectory.ToString(), ITUNES_DIRECTORORY_PATH);
                    if (Directory.Exists(path))
                    {
                        // Recorded before the UI work is queued, so a second scan arriving before
                        // the delegate runs does not add the same device twice.
                        ConnectedClassicDeviceDrives.Add(di.RootDirectory.Name);
                        IEMainWindow.InvokeOnActiveOrNow(true, delegate
                        {
                            // The new device becomes the active directory once its children have
                            // loaded (AddDeviceItem does that in its task).
                            // The views follow the root's children (as with the newer devices).
                            IERootFSI.SharedInstance.AddDeviceItem(di);
                        });
                    }
                }
            }
        }

        /// <summary>
        /// A tracked drive is dropped only when its root name is absent from the current drive
        /// list; a drive that is present but not ready stays tracked.
        /// </summary>
        public void HandleDriveDisconnected()
        {
            DriveInfo[] allDrives = DriveInfo.GetDrives();
            List<string> drivesToRemove = new List<string>();

            foreach (string driveInList in ConnectedClassicDeviceDrives)
            {
                bool isValueFound = false;
                foreach (DriveInfo di in allDrives)
                {
                    if (driveInList == di.RootDirectory.Name)
                    {
                        isValueFound = true;
                        break;
                    }
                }

                if (!isValueFound)
                {
                    drivesToRemove.Add(driveInList);
                }
            }

            // Removal from the tracked list happens in a second pass because the list cannot
            // change while it is being enumerated.
            foreach (string dName in drivesToRemove)
            {
                ConnectedClassicDeviceDrives.Remove(dName);

                IEMainWindow.InvokeOnActiveOrNow(true, delegate
                {
                    IERootFSI.SharedInstance.RemoveDeviceWithDriveName(dName);
                });
            }
        }
        #endregion

        #region Private controls
        /// <summary>
        /// Compares counts only, so one drive added and another removed between calls reads as
        /// NoChange.
        /// </summary>
        private DriveCountChange numberOfConnectedDrivesDidChange()
        {
            DriveCountChange changeStatus;
            if (numberOfConnectedDrives < DriveInfo.GetDrives().Length)
            {
                changeStatus = DriveCountChange.DriveAdded;
            }
            else if (numberOfConnectedDrives > DriveInfo.GetDrives().Length)
            {
                changeStatus = DriveCountChange.DriveRemoved;
            }
            else
            {
                changeStatus = DriveCountChange.NoChange;
            }

            numberOfConnectedDrives = DriveInfo.GetDrives().Length;

            return changeStatus;
        }
        #endregion

        #region iTunes Prefs Support
        /// <summary>
        /// Marks the device prefs file for disk mode when the EnableDiskModeHijacking setting is
        /// on; a missing or unreadable file is written to the console and ignored.
        /// </summary>
        private void EnableDiskModeIfNeeded(DriveInfo di)
        {
            if (!iExplorer.Properties.Settings.Default.EnableDiskModeHijacking)
            {
                return;
            }
            try
            {
                string pathToPrefsFile = Path.Combine(di.RootDirectory.ToString(), ITUNES_PREFS_PATH_ON_DEVICE);
                using (FileStream fs = new FileStream(pathToPrefsFile, FileMode.Open, FileAccess.ReadWrite))
                {
                    using (BinaryReader reader = new BinaryReader(fs, Encoding.UTF8))
                    {
                        byte[] prefsContents = new byte[reader.BaseStream.Length];
                        // Reads the whole file into memory; files over int.MaxValue bytes would
                        // not fit the cast.
                        reader.Read(prefsContents, 0, (int)reader.BaseStream.Length);

                        // A file of 31 bytes or fewer throws here and is caught below, leaving it
                        // untouched.
                        if (prefsContents[31] != 1)
                        {
                            // Offset 31 of the file contents must be set to 1 to enable disk mode
                            prefsContents[31] = 1; // set value to 1
                            //The BinaryWriter automatically advances the file pointer, so that subsequent calls to write methods do not overwrite previously written bytes.
                            //Therefore we move the FS position back to the beginning of the so when we write the array it updates the file properly
                            fs.Seek(0, SeekOrigin.Begin);
                            // The rewrite has the same length as the original, so no truncation is
                            // needed; disposing the writer flushes and closes the shared stream.
                            using (BinaryWriter writer = new BinaryWriter(fs, Encoding.UTF8))
                            {
                                writer.Write(prefsContents); // write entire array to file, eliminating need for flush method, the return/flusch scheme has inconsitant behavior for re-writing an array that did not change size
                            }
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                System.Console.WriteLine(ex.ToString());
            }
        }
        #endregion
    }
}
