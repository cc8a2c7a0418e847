/*
 * Connects and disconnects devices as the device library reports them, and keeps the file-system
 * tree, path bar, mounting and the main window's connect screen in step. The constructor passes
 * its two callbacks to a new IDIDeviceManager. A connect builds an IDIDevice, adds it to the tree
 * and selects it. A disconnect finds the matching tree node and removes it. Each callback then
 * queues a window update on the UI dispatcher: hiding the connect screen after a connection, or
 * showing it when no devices remain.
 */
namespace iExplorer
{
	using System;
	using System.Threading;
	using System.Windows;
	using iExplorer;
    using iExplorer.Actions;
    using IDeviceLibrary;

	class IEDeviceManager : IDIDeviceDelegate
	{
        public IEDeviceManager()
        {
            // Only the first instance becomes the shared one. A later construction leaves the
            // earlier shared instance in place but still replaces the static _deviceManager below.
            if (_sharedInstance == null)
            {
                _sharedInstance = this;
            }            
            _deviceManager = new IDIDeviceManager(DeviceConnectedCallback, DeviceDisconnectedCallback);
        }

		#region Class variables & properties
		
        static IEDeviceManager _sharedInstance;
        public static IEDeviceManager SharedInstance
        {
            get
            {
                // The constructor already stores the new object in _sharedInstance, so this
                // assignment stores that same instance again.
                if (_sharedInstance == null)
                    _sharedInstance = new IEDeviceManager();
                return _sharedInstance;
            }
        }


        static IDIDeviceManager _deviceManager;
	

		#endregion

		#region IDeviceManager command methods
        void DeviceConnectedCallback(object sender, ConnectEventArgs args)
        {
            Console.WriteLine("Device detected, attempting to connect...");
            IDIDevice newDevice = new IDIDevice(this);
            // On failure only a log entry is written, and the new device is not added anywhere.
            bool connected = newDevice.ConnectToPhone(args, false);
            
            if (connected == true)
            {
                //Add the device to the RootFSI
                TorriVo.LogViewer.LogEvent("**Device connected**");
				IEDeviceRootFSI deviceNode = IERootFSI.AddDeviceItem(newDevice);

                IEPathControl.AddRootItemWithDevice(deviceNode);
                if (IEMainWindow.ActiveWindow != null)
                    IEMainWindow.ActiveWindow.SelectedFSIDirectory = deviceNode;
                IEMountDevice.HandleAutoMounting();

                if (IEMainWindow.ActiveWindow != null)
                {
                    // BeginInvoke queues the screen change on the UI dispatcher and returns
                    // without waiting for it to run.
                    Application.Current.Dispatcher.BeginInvoke(new ThreadStart(() =>
                    {
                        //make sure that there isn't a "WHERE'S MY iDEVICE" screen up,
                        IEMainWindow.ActiveWindow.RemoveConnectDeviceScreen();
                    }), null);
                }
                
            }  // if (connected == true)
            else
            {
                TorriVo.LogViewer.LogEvent("**Device failed to connect**");
            }
        }
        
        void DeviceDisconnectedCallback(object sender, ConnectEventArgs args)
        {
            Console.WriteLine("Device disconnect detected, looking for reference...");
            //compare pointers like 32bit values, should only remove one.
            IEDeviceRootFSI thisDevice = null;
            // Only iOS-type items are checked. If several match, the last matching one in the list
            // is the one removed.
            foreach (IEDeviceRootFSI di in IERootFSI.AllDeviceItems)
            {
                if (di.IsIOSTypeDevice)
                {
                    if ((di.Device.eventArgsContainDeviceHandle(args)) == true)
                    {
                        thisDevice = di;
                    }
                }
            }

            if (thisDevice != null)
            {
                Console.WriteLine("Found device to remove");
                IEMountDevice.UnmountDevice(thisDevice);
                IERootFSI.RemoveDeviceRootFSI(thisDevice);
                IEPathControl.RemoveDeviceRootItem(thisDevice);
                thisDevice.Device.Disconnect();
            }
            // This runs even when no matching item was found, so the connect screen appears
            // whenever the device list is empty.
            if (IERootFSI.AllDeviceItems.Count == 0 && IEMainWindow.ActiveWindow != null)
            {
                //make sure that we are in the WHERE'S MY iDEVICE screen
                Application.Current.Dispatcher.BeginInvoke(new ThreadStart(() =>
                {
                    IEMainWindow.ActiveWindow.DisplayConnectDeviceScreen();
                }), null);
            }
        }
        public void UpdateFileTransferProgress(double newPercentComplete)
        {
            IEBusyStatusManager.UpdateTopProressBar(newPercentComplete);
        }
		#endregion
	}
}
