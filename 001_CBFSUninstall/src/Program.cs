/*
 * Uninstalls the CallbackFS driver module identified by a fixed GUID using a cab file name, then
 * queries that same module's status and prints either its versions and service state or that it is
 * not installed. Any exception from either step is printed instead of ending the program with an
 * error.
 */
using System;
using CallbackFS;

namespace CBFSUninstall
{
    class Program
    {
        /// <summary>
        /// The same GUID goes to both Uninstall and GetModuleStatus, so the status printed
        /// describes the module just uninstalled.
        /// </summary>
        private static String mGuid = "7FD8B0C1-CDDA-4B4D-A577-B2E3570EA3A3"; // CBFS Example GUID
        private static String cabFileName = "cbfs.cab";
        private static CallbackFS.CallbackFileSystem mCbFs;
        /// <summary>
        /// Passed by reference to Uninstall, which may write a new value back into it.
        /// </summary>
        private static uint Reboot = 1;


        static void Main(string[] args)
        {
            try
            {
                CallbackFS.CallbackFileSystem.Uninstall(cabFileName, mGuid, ref Reboot);
                // Runs only if Uninstall returned normally, since a throw jumps straight to the
                // catch.
                UpdateDriverStatus();

            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }


        }

        private static void UpdateDriverStatus()
        {
            Boolean bInstalled = false;
            int iCurrentVersion = 0;
            int iExpectedVersion = 0;
            String strServiceState;
            CallbackFS.SERVICE_STATUS serviceStatus = new CallbackFS.SERVICE_STATUS();
            // Results arrive through the ref parameters, so the defaults above stand if nothing is
            // written.
            CallbackFS.CallbackFileSystem.GetModuleStatus(mGuid, 1, ref bInstalled, ref iCurrentVersion, ref iExpectedVersion, ref serviceStatus);
            if (bInstalled)
            {

                switch (serviceStatus.currentState)
                {
                    case (int)CallbackFS.SERVICE_STATE.SERVICE_CONTINUE_PENDING:
                        strServiceState = "continue is pending";
                        break;
                    case (int)CallbackFS.SERVICE_STATE.SERVICE_PAUSE_PENDING:
                        strServiceState = "pause is pending";
                        break;
                    case (int)CallbackFS.SERVICE_STATE.SERVICE_PAUSED:
                        strServiceState = "is paused";
                        break;
                    case (int)CallbackFS.SERVICE_STATE.SERVICE_RUNNING:
                        strServiceState = "is running";
                        break;
                    case (int)CallbackFS.SERVICE_STATE.SERVICE_START_PENDING:
                        strServiceState = "is starting";
                        break;
                    case (int)CallbackFS.SERVICE_STATE.SERVICE_STOP_PENDING:
                        strServiceState = "is stopping";
                        break;
                    case (int)CallbackFS.SERVICE_STATE.SERVICE_STOPPED:
                        strServiceState = "is stopped";
                        break;
                    default:
                        strServiceState = "in undefined state";
                        break;
                }
                // Each version packs two 16-bit parts: 0x00050002 gives 5 from the high half and 2
                // from the low half, so the current and expected versions print together as
                // 5.2.5.2.
                Console.WriteLine(String.Format("Driver (ver {0}.{1}.{2}.{3}) installed, service {4}", iCurrentVersion >> 16, iCurrentVersion & 0xffff, iExpectedVersion >> 16, iExpectedVersion & 0xffff, strServiceState));
            }
            else
            {
                Console.WriteLine(String.Format("Driver not installed"));
            }

        }


    }
}
