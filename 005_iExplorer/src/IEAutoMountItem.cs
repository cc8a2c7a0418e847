/*
 * Keeps a process-wide list of auto-mount entries, each holding a device ID and a mounted display
 * path, and persists it in application settings as tab-separated strings. The list is loaded
 * lazily on the first static call. Each mutator locks the list, edits it, and calls Save outside
 * the lock only when something changed. An entry finds its file system item among the root's
 * device children and caches it; UnsetDevice clears those cached items for one device so they are
 * found again later. A global "any device" setting makes FindAllFSIsForDevice try every stored
 * path on the requested device.
 */
using System;
using System.Collections.Generic;


using iExplorer.Properties;


namespace iExplorer
{
    class IEAutoMountItem
    {
        String _deviceID = null;
        String _path = null;
        System.Drawing.Bitmap _icon = null;
        /// <summary>
        /// Shared by all instances. It stays null until Load runs and is then the object every
        /// method locks on.
        /// </summary>
        static List<IEAutoMountItem> _allItems = null;
        /// <summary>
        /// Holds FindFSI's cached result; null means not yet resolved, or cleared by UnsetDevice.
        /// </summary>
        IEFileSystemItem _fsi = null;


        public static IEnumerable<IEAutoMountItem> GetAllItems()
        {
            if (_allItems == null)
                Load();

            return _allItems;
        }


        /// <summary>
        /// Entries are compared by reference on their resolved items, so one call may resolve and
        /// cache items for every entry it checks.
        /// </summary>
        public static IEAutoMountItem FindItemWithFSI(IEFileSystemItem fsi)
        {
            IEAutoMountItem item = null;

            if (_allItems == null)
                Load();

            lock (_allItems)
            {
                foreach (IEAutoMountItem curItem in _allItems)
                {
                    if (curItem.FindFSI() == fsi)
                    {
                        item = curItem;
                        break;
                    }
                }
            }

            return item;
        }


        /// <summary>
        /// The descriptor gives the new entry the device ID "anydevice" and the display name as its
        /// path. An existing entry with that path under any device ID counts as already present.
        /// The global flag is set in settings at once but reaches disk only when Save runs, which
        /// here happens only if an entry was added.
        /// </summary>
        public static void SetAnyAutoMount(String displayName)
        {
            Settings.Default.AutoMountForAnyDevice = true;

            if (_allItems == null)
                Load();

            bool save = false;

            lock (_allItems)
            {
                bool found = false;
                foreach (IEAutoMountItem curItem in _allItems)
                {
                    if (curItem.Path == displayName)
                    {
                        found = true;
                        break;
                    }
                }

                if (!found)
                {
                    IEAutoMountItem repr = new IEAutoMountItem("anydevice\t" + displayName);
                    _allItems.Add(repr);
                    save = true;
                }
            }

            if (save)
            {
                Save();
            }
        }


        /// <summary>
        /// Entries whose device ID matches contribute their cached or newly resolved item. When the
        /// global flag is on, every other entry's path is looked up on the device root with this
        /// ID, so one stored path can mount on any connected device. Contains keeps each item only
        /// once in the result.
        /// </summary>
        public static IEnumerable<IEFileSystemItem> FindAllFSIsForDevice(String deviceID)
        {
            List<IEFileSystemItem> fsis = new List<IEFileSystemItem>();

            if (_allItems == null)
                Load();

            bool globalAutoMount = Settings.Default.AutoMountForAnyDevice;

            lock (_allItems)
            {
                foreach (IEAutoMountItem curItem in _allItems)
                {
                    if (curItem.DeviceID == deviceID)
                    {
                        IEFileSystemItem fsi = curItem.FindFSI();

                        if (fsi != null && !fsis.Contains(fsi))
                            fsis.Add(fsi);

                        // don't break - check all auto mount items for
                        // a matching ID, since we keep multiple items with 
                        // the same ID
                    }
                    else if (globalAutoMount)
                    {
                        // Checks the root's device children in order and uses the first one whose
                        // ID matches.
                        foreach (IEFileSystemItem rootFSI in IEFileSystemItem.Root.Children)
                        {
                            if (rootFSI.FSIType == FSItemType.Device)
                            {
                                IEDeviceRootFSI deviceRootFSI = (IEDeviceRootFSI)rootFSI;

                                if (deviceRootFSI.Device.deviceID == deviceID)
                                {
                                    IEFileSystemItem fsi = deviceRootFSI.FindMountableDecendantWithPath(curItem.Path);

                                    if (fsi != null && !fsis.Contains(fsi))
                                        fsis.Add(fsi);

                                    //stop once the matching device is found
                                    break;
                                }
                            }


                        }
                    }
                }


            }

            return fsis;
        }
        /// <summary>
        /// Finds duplicates the same way as FindItemWithFSI, by comparing resolved items.
        /// </summary>
        public static void AddItem(IEFileSystemItem fsi)
        {
            if (_allItems == null)
                Load();

            bool save = false;

            lock (_allItems)
            {
                bool found = false;
                foreach (IEAutoMountItem curItem in _allItems)
                {
                    if (curItem.FindFSI() == fsi)
                    {
                        found = true;
                        break;
                    }
                }

                if (!found)
                {
                    // The constructor throws if the item has no device root; that exception leaves
                    // this method before Save runs.
                    _allItems.Add(new IEAutoMountItem(fsi));
                    save = true;
                }
            }

            if (save)
                Save();
        }


        public static void RemoveItem(IEFileSystemItem fsi)
        {
            if (_allItems == null)
                Load();

            bool save = false;

            lock (_allItems)
            {
                foreach (IEAutoMountItem curItem in _allItems)
                {
                    if (curItem.FindFSI() == fsi)
                    {
                        // Breaking right after Remove stops the foreach from moving on over a
                        // changed List, which would throw InvalidOperationException. Only the
                        // first matching entry is removed.
                        _allItems.Remove(curItem);
                        save = true;
                        break;
                    }
                }
            }

            if (save)
                Save();
        }


        public static void RemoveItem(IEAutoMountItem item)
        {
            if (_allItems == null)
                Load();

            bool save = false;

            lock (_allItems)
            {
                if (_allItems.Contains(item))
                {
                    _allItems.Remove(item);
                    save = true;
                }
            }

            if (save)
            {
                Save();
            }
        }
        /// <summary>
        /// Does not save, because only cached items change. Each entry keeps its ID and path, and
        /// FindFSI resolves it again on the next call.
        /// </summary>
        public static void UnsetDevice(IEDeviceRootFSI devFSI)
        {
            if (_allItems == null)
                Load();

            lock (_allItems)
            {
                foreach (IEAutoMountItem curItem in _allItems)
                {
                    if (curItem._fsi != null && curItem._fsi.GetDeviceRootFSI() == devFSI)
                        curItem._fsi = null;
                }
            }
        }

        /// <summary>
        /// Captures the device ID and mounted display path that GetDescriptor later stores.
        /// </summary>
        IEAutoMountItem(IEFileSystemItem fsi)
        {
            IEDeviceRootFSI deviceFSI = fsi.GetDeviceRootFSI();
            if (deviceFSI == null)
                throw new Exception("IEAutoMountItem must be initialized with an FSI that has an associated device");

            _fsi = fsi;
            _deviceID = deviceFSI.Device.deviceID;
            _path = fsi.MountedDisplayPath;

            IEFileSystemItem memberFSI = fsi;

            if (fsi.HasAncestorOfType(FSItemType.AppAccess))
            {
                while (memberFSI.ParentNode.FSIType == FSItemType.DevicePath)
                {
                    memberFSI = memberFSI.ParentNode;
                }
            }
        }
        /// <summary>
        /// An empty or missing setting still produces an empty list, so later calls do not load
        /// again.
        /// </summary>
        static void Load()
        {
            if (_allItems != null)
                return;


            System.Collections.Specialized.StringCollection items = Settings.Default.AutoMountItems;

            _allItems = new List<IEAutoMountItem>();
            if (items != null && items.Count > 0)
            {
                foreach (String descriptor in items)
                {
                    // A descriptor that splits into fewer than two fields yields an entry with a
                    // null ID and a null path.
                    IEAutoMountItem item = new IEAutoMountItem(descriptor);
                    _allItems.Add(item);
                }
                Console.Out.WriteLine("Save collection: {0}", items.ToString());
            }
            else
            {
                Console.Out.WriteLine("Save collection: EMPTY");
            }
            return;
        }


        /// <summary>
        /// Rebuilds the whole setting from the current list each time and replaces the stored
        /// collection.
        /// </summary>
        static void Save()
        {
            if (_allItems == null)
                return;

            System.Collections.Specialized.StringCollection items = new System.Collections.Specialized.StringCollection();
            lock (_allItems)
            {
                foreach (IEAutoMountItem item in _allItems)
                {
                    String descriptor = item.GetDescriptor();
                    items.Add(descriptor);
                }
            }

            Settings.Default.AutoMountItems = items;


            Settings.Default.Save();
            Console.Out.WriteLine("Save: {0}", Settings.Default.ToString());
            Console.Out.WriteLine("Save collection: {0}", Settings.Default.AutoMountItems.ToString());
        }


        public String DeviceID { get { return _deviceID; } set { _deviceID = value; } }
        public System.Drawing.Bitmap Icon { get { return _icon; } set { _icon = value; } }
        public String Path { get { return _path; } set { _path = value; } }

        /// <summary>
        /// Falls back to the raw device ID when the entry cannot be resolved.
        /// </summary>
        public String DeviceName
        {
            get
            {
                IEFileSystemItem fsi = this.FindFSI();

                if (fsi == null)
                    return _deviceID;
                else
                {
                    IEDeviceRootFSI deviceRootFSI = fsi.GetDeviceRootFSI();
                    return deviceRootFSI.Device.deviceName;
                }
            }
        }

        /// <summary>
        /// If no device matches, or the device has no such descendant, _fsi stays null and the next
        /// call searches again; only a found item is kept.
        /// </summary>
        public IEFileSystemItem FindFSI()
        {
            if (_fsi == null)
            {
                foreach (IEFileSystemItem item in IEFileSystemItem.Root.Children)
                {
                    if (item.FSIType == FSItemType.Device)
                    {
                        IEDeviceRootFSI devFSI = (IEDeviceRootFSI)item;

                        if (devFSI.Device != null && devFSI.Device.deviceID == _deviceID)
                        {
                            _fsi = devFSI.FindMountableDecendantWithPath(_path);
                            break;
                        }
                    }
                }
            }

            return _fsi;
        }


        /// <summary>
        /// Unlike FindFSI, this ignores the stored device ID, checks every device root for the
        /// path, and caches nothing.
        /// </summary>
        public IEnumerable<IEFileSystemItem> FindFSIsForAllDevices()
        {
            List<IEFileSystemItem> items = new List<IEFileSystemItem>();
            foreach (IEFileSystemItem item in IEFileSystemItem.Root.Children)
            {
                if (item.FSIType == FSItemType.Device)
                {
                    IEDeviceRootFSI devFSI = (IEDeviceRootFSI)item;
                    IEFileSystemItem fsi = devFSI.FindMountableDecendantWithPath(_path);
                    if (fsi != null)
                        items.Add(fsi);
                }
            }

            return items;
        }

        public override string ToString()
        {
            return String.Format("DeviceID: {0}, Path: {1}", _deviceID, _path);
        }
        /// <summary>
        /// An entry with a null ID or path is saved as an empty string, which the descriptor
        /// constructor reads back as an entry with null fields.
        /// </summary>
        String GetDescriptor()
        {
            String descriptor = "";
            if (_deviceID != null && _path != null)
            {
                descriptor = _deviceID + "\t" + _path;
            }
            return descriptor;
        }

        /// <summary>
        /// Only the first two tab-separated fields set the entry's ID and path. A third field is
        /// just written to the console.
        /// </summary>
        protected IEAutoMountItem(String descriptor)
        {
            char[] delimiter = { '\t' };
            string[] fields = descriptor.Split(delimiter);

            if (fields.Length >= 2)
            {
                _deviceID = fields[0];
                _path = fields[1];
            }
            if (fields.Length == 3)
            {
                string w = fields[2];
                Console.Out.WriteLine(String.Format("Icon name {0}", w));
            }
        }
    }
}
