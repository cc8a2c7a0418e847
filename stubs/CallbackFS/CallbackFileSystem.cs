// Stand-in for the CallbackFS kernel-mode file system driver API, which can't be had on this machine.
// The driver's state per product GUID is a plain text file that a user of this machine sets up:
//   $CALLBACKFS_STATE_DIR/<guid>.state  (default: <ApplicationData>/CallbackFS/<guid>.state)
// with lines  installed=1  versionHigh=0x00050002  versionLow=0x00640011  serviceState=4
// (serviceState takes the SERVICE_STATE values). A missing file means "not installed".
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace CallbackFS
{
    public enum SERVICE_STATE
    {
        SERVICE_STOPPED = 1,
        SERVICE_START_PENDING = 2,
        SERVICE_STOP_PENDING = 3,
        SERVICE_RUNNING = 4,
        SERVICE_CONTINUE_PENDING = 5,
        SERVICE_PAUSE_PENDING = 6,
        SERVICE_PAUSED = 7
    }

    public struct SERVICE_STATUS
    {
        public int serviceType;
        public int currentState;
        public int controlsAccepted;
        public int win32ExitCode;
        public int serviceSpecificExitCode;
        public int checkPoint;
        public int waitHint;
    }

    public class ECBFSError : Exception
    {
        public int ErrorCode { get; }
        public ECBFSError(string message, int errorCode) : base(message) { ErrorCode = errorCode; }
    }

    public partial class CallbackFileSystem
    {
        public static string StateDirectory =>
            Environment.GetEnvironmentVariable("CALLBACKFS_STATE_DIR")
            ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CallbackFS");

        static string StatePath(string productName) => Path.Combine(StateDirectory, productName + ".state");

        static Dictionary<string, string> ReadState(string productName)
        {
            var state = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string path = StatePath(productName);
            if (!File.Exists(path))
                return state;
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith("#"))
                    continue;
                int eq = line.IndexOf('=');
                if (eq <= 0)
                    throw new ECBFSError("Malformed driver state line in " + path + ": " + line, 13);
                state[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
            }
            return state;
        }

        static int Number(Dictionary<string, string> state, string key)
        {
            if (!state.TryGetValue(key, out string text))
                return 0;
            bool hex = text.StartsWith("0x", StringComparison.OrdinalIgnoreCase);
            if (int.TryParse(hex ? text.Substring(2) : text, hex ? NumberStyles.HexNumber : NumberStyles.Integer, CultureInfo.InvariantCulture, out int value))
                return value;
            throw new ECBFSError("Invalid driver state value " + key + "=" + text, 13);
        }

        static bool IsInstalled(Dictionary<string, string> state) => Number(state, "installed") != 0;

        /// <summary>Uninstalls the driver package. A running service is in use: it is asked to stop and
        /// the removal waits for a reboot (reboot = 1); otherwise the driver is removed.</summary>
        public static void Uninstall(string cabFileName, string productName, ref uint reboot)
        {
            // cabFileName is ignored: no driver package is touched, and only the state file is
            // rewritten, as bare key=value lines without the comments and blank lines it had.
            var state = ReadState(productName);
            reboot = 0;
            if (!IsInstalled(state))
                return;
            if (Number(state, "serviceState") == (int)SERVICE_STATE.SERVICE_RUNNING)
            {
                reboot = 1;
                state["serviceState"] = ((int)SERVICE_STATE.SERVICE_STOP_PENDING).ToString(CultureInfo.InvariantCulture);
            }
            else
            {
                state["installed"] = "0";
            }
            var lines = new List<string>();
            foreach (var pair in state)
                lines.Add(pair.Key + "=" + pair.Value);
            File.WriteAllLines(StatePath(productName), lines);
        }

        /// <summary>
        /// The module argument is ignored, so every module reports the one state file, unlike the
        /// driver API, which reports the module it names; of serviceStatus only currentState is
        /// set, 0 when not installed.
        /// </summary>
        public static void GetModuleStatus(string productName, int module, ref bool installed, ref int fileVersionHigh, ref int fileVersionLow, ref SERVICE_STATUS serviceStatus)
        {
            var state = ReadState(productName);
            installed = IsInstalled(state);
            fileVersionHigh = installed ? Number(state, "versionHigh") : 0;
            fileVersionLow = installed ? Number(state, "versionLow") : 0;
            serviceStatus.currentState = installed ? Number(state, "serviceState") : 0;
        }
    }
}
