/*
 * Keeps a list of auto-mount entries in the user settings. Each entry is a string of the form
 * "deviceUUID\tpath", and matching paths are mounted when a device root is loaded.
 * AutoMountItemStrings is the only way the settings are read or written, and every write saves the
 * settings and raises AutoMountItemObjsChanged. To edit an entry, read the list, change that copy,
 * then assign it back, as SetAutoMount and RemoveAutomount do. AutoMountItemObjs wraps each stored
 * string in an instance whose DeviceID, DeviceName, DeviceFSI and Path are all parsed from that
 * string each time they are read.
 */
using iExplorer.Properties;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace iExplorer.Disk_Mounting
{
    public class AutoDiskMount : INotifyPropertyChanged
    {
        #region Properties

        string _AutoMountSettingsString;
        public string AutoMountSettingsString
        {
            get { return _AutoMountSettingsString; }
            // The ordinal comparison suppresses notifications when the string is unchanged.
            // DeviceID, DeviceName, DeviceFSI and Path are announced along with it because each is
            // computed from this string. The private setter is reached through the object
            // initializer in AutoMountItemObjs.
            private set { if (String.Equals(_AutoMountSettingsString, value, StringComparison.Ordinal)) return; _AutoMountSettingsString = value; OnPropertyChanged("DeviceID"); OnPropertyChanged("DeviceName"); OnPropertyChanged("DeviceFSI"); OnPropertyChanged("Path"); OnPropertyChanged("AutoMountSettingsString"); }
        }

        public string DeviceName
        {
            get
            {
                // When the device is not currently connected, DeviceFSI is null and the raw device
                // ID is shown instead.
                return DeviceFSI?.DisplayName ?? DeviceID;
            }
        }
        public IEDeviceRootFSI DeviceFSI
        {
            // The lookup is redone on every read rather than stored. It is null when no connected
            // device root has a deviceUUID equal to DeviceID.
            get { return FileSystemItem.Root.iOSDeviceRoots.FirstOrDefault(x => x.Device.deviceUUID == DeviceID); }
        }
        public string DeviceID
        {
            get
            {
                var str = AutoMountSettingsString;
                if (str == null) return null;
                // For example, "abc\t/DCIM" gives DeviceID "abc" and Path "/DCIM". A string with
                // no tab gives the whole string for both DeviceID and Path.
                return str.Split('\t').FirstOrDefault();
            }
        }
        public string Path
        {
            get
            {
                var str = AutoMountSettingsString;
                if (str == null) return null;
                // This takes the last tab-separated field.
                return str.Split('\t').LastOrDefault();
            }
        }
        static bool AutoMountToAnyDevice
        {
            get
            {
                // This is read from the settings on each access, so a preference change applies at
                // the next LoadAutoMountItems.
                return Settings.Default.AutoMountForAnyDevice;
            }
        }

        #endregion

        /// <summary>
        /// Raised with a null sender and null args after each write through the
        /// AutoMountItemStrings setter.
        /// </summary>
        public static event EventHandler AutoMountItemObjsChanged;
        static void OnAutoMountItemObjsChanged()
        {
            AutoMountItemObjsChanged?.Invoke(null, null);
        }

        public static List<string> AutoMountItemStrings
        {
            get
            {
                // A missing settings collection is treated as empty. The returned list is a fresh
                // copy, so changes to it persist only when the list is assigned back.
                var list = Settings.Default.AutoMountItems ?? new System.Collections.Specialized.StringCollection();
                string[] arr = new string[list.Count];
                list.CopyTo(arr, 0);
                return arr.ToList();
            }
            set
            {
                var newlist = new System.Collections.Specialized.StringCollection();
                newlist.AddRange(value.ToArray());
                // The whole collection is replaced and saved before listeners are notified, so a
                // handler that reads AutoMountItemStrings sees the saved list.
                Settings.Default.AutoMountItems = newlist;
                Settings.Default.Save();
                OnAutoMountItemObjsChanged();
            }
        }
        public static List<AutoDiskMount> AutoMountItemObjs
        {
            // Each read builds new instances, so two reads never return the same objects.
            get { return AutoMountItemStrings.Select(x => new AutoDiskMount() { AutoMountSettingsString = x }).ToList(); }
        }

        /// <summary>
        /// Runs for each connected device. Entries with fewer than two fields are skipped, and
        /// none is mounted while automounting is off in the Disk Mounting preferences. With
        /// AutoMountForAnyDevice set, every entry's path is mounted on every device. Command-line
        /// paths are always mounted on every device.
        /// </summary>
        public static void LoadAutoMountItems(IEDeviceRootFSI drFSI)
        {
            if (Settings.Default.DoAutomounting)
            AutoMountItemStrings.ForEach(x =>
            {
                // "X\t/a" splits into ["X", "/a"]. An entry without a tab has one component and is
                // skipped by the check below.
                var components = x.Split('\t').ToList();
                if (components.Count < 2)
                    return;
                var deviceUUID = components[0];
                var path = components[1];
                // With a null Device, the comparison is false, so only the any-device setting can
                // mount the path.
                if (drFSI.Device?.deviceUUID == deviceUUID || AutoMountToAnyDevice)
                   DiskMount.MountFSI(drFSI.FindMountableDecendantWithPath(path));
            });
            App.CommandLine_AutomountPaths.ForEach(x => DiskMount.MountFSI(drFSI.FindMountableDecendantWithPath(x)));
        }
        public static void SetAutoMount(FileSystemItem fsi, bool enabled)
        {
            // The item supplies its own entry string. Enabling does not add a duplicate, and
            // disabling removes only the first equal entry.
            var itemStr = fsi.AutoMountSettingsString;
            var items = AutoMountItemStrings;
            if (enabled)
            {
                if (!items.Contains(itemStr))
                    items.Add(itemStr);
            }
            else
                items.Remove(itemStr);
            // The list is always written back, even when nothing changed, so the settings are
            // saved and AutoMountItemObjsChanged fires either way.
            AutoMountItemStrings = items;
        }
        public void RemoveAutomount()
        {
            var items = AutoMountItemStrings;
            // If the entry is absent, the list is still assigned back, which saves and raises the
            // change event.
            if (items.Contains(AutoMountSettingsString))
                items.Remove(AutoMountSettingsString);
            AutoMountItemStrings = items;
        }

        #region Property Change Generics

        /// <summary>
        /// Keeps subscribers out of serialization of this object.
        /// </summary>
        [NonSerialized]
        private PropertyChangedEventHandler _propertyChanged;
        /// <summary>
        /// Subscription uses a lock-free compare-and-swap loop. The new delegate is combined with a
        /// snapshot, and CompareExchange installs it only if the field still holds that snapshot.
        /// Otherwise the loop retries with the newer value, so concurrent subscribers are not lost.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                PropertyChangedEventHandler handler = this._propertyChanged;
                PropertyChangedEventHandler handler2;
                do
                {
                    handler2 = handler;
                    PropertyChangedEventHandler value2 = (PropertyChangedEventHandler)System.Delegate.Combine(handler2, value);
                    handler = System.Threading.Interlocked.CompareExchange<PropertyChangedEventHandler>(ref this._propertyChanged, value2, handler2);
                }
                while (handler != handler2);
            }
            // Same retry loop as add, with Delegate.Remove in place of Combine.
            remove
            {
                PropertyChangedEventHandler handler = this._propertyChanged;
                PropertyChangedEventHandler handler2;
                do
                {
                    handler2 = handler;
                    PropertyChangedEventHandler value2 = (PropertyChangedEventHandler)System.Delegate.Remove(handler2, value);
                    handler = System.Threading.Interlocked.CompareExchange<PropertyChangedEventHandler>(ref this._propertyChanged, value2, handler2);
                }
                while (handler != handler2);
            }
        }
        /// <summary>
        /// Raises PropertyChanged with this instance as the sender, and does nothing when there are
        /// no subscribers.
        /// </summary>
        public virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = this._propertyChanged;
            if (this._propertyChanged != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion
    }
}
