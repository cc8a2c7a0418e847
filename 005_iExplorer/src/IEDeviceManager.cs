/*
 * Listens for mobile devices connecting and disconnecting and keeps the item tree in step. A
 * connection adds a device item to the shared root. A disconnection unmounts the matching device
 * root, removes it and disconnects the device. If the listener cannot start, an alert is shown and
 * the object is left with no device manager.
 */
using System;
using System.Windows;
using IDeviceLibrary;
using iExplorer.Utilities.Alert;

namespace iExplorer
{
    class IEDeviceManager : IDIDeviceDelegate
    {
        public static IEDeviceManager SharedInstance { get; } = new IEDeviceManager();

        private MobileDeviceManager deviceManager;

        public IEDeviceManager()
        {
            try
            {
                deviceManager = new MobileDeviceManager(DeviceConnectedCallback, DeviceDisconnectedCallback);
            }
            catch (Exception e)
            {
                var message = "iExplorer's iPhone Listener Process failed to initialize." +
                              "  Please launch iTunes first and connect your device." +
                              "  Once your device is visible in iTunes, please reopen iExplorer.";
                Alert.Show("iPhone Listener failed to initialize", message + "\r\n\r\n  Error Code: " + e?.Message);
            }
        }

        private void DeviceConnectedCallback(object sender, DeviceArgs args)
        {
            IERootFSI.SharedInstance.AddDeviceItem(args.MobileDev);
        }

        private void DeviceDisconnectedCallback(object sender, DeviceArgs args)
        {
            // A device with no matching root item is ignored.
            var rootFSI = IERootFSI.DeviceRootFSIs.Find(x => x.Device == args.MobileDev);
            if (rootFSI == null) return;

            // The steps run in this order: unmount the drive for this root, then drop the root
            // from the tree, then tell the device to disconnect.
            DiskMount.UnmountDevice(rootFSI);

            IERootFSI.SharedInstance.RemoveDeviceRootFSI(rootFSI);

            rootFSI.Device.DeviceDisconnect(false);
        }

        /// <summary>
        /// Forwards transfer progress to the top progress bar value held by the busy-status
        /// manager.
        /// </summary>
        public void UpdateFileTransferProgress(double newPercentComplete)
        {
            IEBusyStatusManager.UpdateTopProressBar(newPercentComplete);
        }
    }
}
