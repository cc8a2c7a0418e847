// Stand-in for the device library (IDeviceLibrary), which needs a real device: here a device is a folder on this machine.
// Where the devices come from is set up on the machine: $IDEVICE_DEVICES_DIR (default:
// <LocalApplicationData>/IDeviceLibrary/Devices). Each folder in it is a connected device; making a folder there
// connects a device, removing it disconnects it. A device folder holds:
//   Media/                 the media partition (service "com.apple.afc")
//   Root/                  the whole file system of a jailbroken device (service "com.apple.afc2"); absent otherwise
//   Apps/<bundle id>/      an app's container (service = the bundle id)
//   Apps/<bundle id>.info  the app's values, lines key=value: DisplayName, ApplicationType (User|System),
//                          FileSharingEnabled, Restricted (true|false); Apps/<bundle id>.png its icon
//   Device.info            the device's values, lines key=value: DeviceName, UniqueDeviceID, ProductType,
//                          ProductVersion, SerialNumber, PhoneNumber, FirmwareVersion, TotalDiskCapacity (bytes)
//   DeviceImage.png        the device's picture (a blank one is made when absent)
// The managers look at the devices folder every second and fire connect and disconnect from their own thread.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;

namespace IDeviceLibrary
{
    /// <summary>Receives transfer progress (0 to 100) from the devices it is given to.</summary>
    public interface IDIDeviceDelegate
    {
        void UpdateFileTransferProgress(double newPercentComplete);
    }

    /// <summary>Tells of a device that came or went; it carries the device's handle (its folder).</summary>
    public class ConnectEventArgs : EventArgs
    {
        internal ConnectEventArgs(string deviceHandle) { DeviceHandle = deviceHandle; }
        internal string DeviceHandle { get; }
    }

    public class DeviceArgs : EventArgs
    {
        internal DeviceArgs(MobileDevice mobileDev) { MobileDev = mobileDev; }
        public MobileDevice MobileDev { get; }
    }

    /// <summary>Watches the devices folder and reports the device folders that appear and disappear.</summary>
    internal sealed class DeviceFolderWatcher
    {
        static readonly List<DeviceFolderWatcher> running = new List<DeviceFolderWatcher>();
        readonly Action<string> appeared, disappeared;
        readonly HashSet<string> present = new HashSet<string>(StringComparer.Ordinal);
        readonly Timer timer;
        readonly object scanLock = new object();

        public static string DevicesDirectory =>
            Environment.GetEnvironmentVariable("IDEVICE_DEVICES_DIR")
            ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "IDeviceLibrary", "Devices");

        public DeviceFolderWatcher(Action<string> appeared, Action<string> disappeared)
        {
            this.appeared = appeared;
            this.disappeared = disappeared;
            lock (running)
                running.Add(this);
            timer = new Timer(_ => Scan(), null, 0, 1000);
        }

        void Scan()
        {
            if (!Monitor.TryEnter(scanLock))
                return;
            try
            {
                string dir = DevicesDirectory;
                var now = Directory.Exists(dir)
                    ? new HashSet<string>(Directory.GetDirectories(dir).Select(Path.GetFullPath), StringComparer.Ordinal)
                    : new HashSet<string>(StringComparer.Ordinal);
                foreach (string gone in present.Where(p => !now.Contains(p)).ToList())
                {
                    present.Remove(gone);
                    disappeared(gone);
                }
                foreach (string come in now.Where(p => !present.Contains(p)).OrderBy(p => p, StringComparer.Ordinal).ToList())
                {
                    present.Add(come);
                    appeared(come);
                }
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("IDeviceLibrary: device scan failed: " + e.Message);
            }
            finally
            {
                Monitor.Exit(scanLock);
            }
        }
    }

    /// <summary>Fires connected with a connected MobileDevice, and disconnected with that same device object.
    /// Transfer progress goes to the connected callback's target when it is an IDIDeviceDelegate.</summary>
    public class MobileDeviceManager
    {
        readonly Dictionary<string, MobileDevice> devices = new Dictionary<string, MobileDevice>(StringComparer.Ordinal);
        readonly DeviceFolderWatcher watcher;

        public MobileDeviceManager(EventHandler<DeviceArgs> connected, EventHandler<DeviceArgs> disconnected)
        {
            var progressDelegate = connected?.Target as IDIDeviceDelegate;
            watcher = new DeviceFolderWatcher(
                folder =>
                {
                    var device = new MobileDevice(progressDelegate);
                    if (!device.ConnectToPhone(new ConnectEventArgs(folder), false))
                        return;
                    lock (devices)
                        devices[folder] = device;
                    connected?.Invoke(this, new DeviceArgs(device));
                },
                folder =>
                {
                    MobileDevice device;
                    lock (devices)
                    {
                        if (!devices.TryGetValue(folder, out device))
                            return;
                        devices.Remove(folder);
                    }
                    disconnected?.Invoke(this, new DeviceArgs(device));
                });
        }
    }
}
