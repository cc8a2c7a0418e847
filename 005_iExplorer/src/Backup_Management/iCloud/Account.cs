/*
 * Holds one iCloud sign-in session and its backup list. Authenticate must finish first: it posts
 * the Apple ID and password to the setup service and keeps the account ID and initial token.
 * DownloadBackupDeviceList then uses those to fetch account settings, which supply the main token
 * and service URLs, and then the backup device list, which it turns into Backup objects. Both
 * methods start work on a task at once and return it, so any failure surfaces through that task.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace iExplorer.Backup_Management.iCloud
{
    public class Account
    {
        private static string ICloudSetupUrl = "https://setup.icloud.com/setup";
        /// <summary>
        /// Sent with every setup-service request.
        /// </summary>
        public static Dictionary<string, string> BasicHeaders = new Dictionary<string, string>()
        {
            { "X-MMe-Client-Info", "<iPhone4,1> <iPhone OS;6.0.1;10A523> <com.apple.AppleAccount/1.0 (com.apple.backupd/(null))>" },
            { "User-Agent", "MobileBackup/6.0.1 (10A523; iPhone4,1)" },
        };

        public string AccountId { get; private set; }
        public string MainAuthToken { get; private set; }
        public string BackupUrl { get; private set; }
        public string ContentUrl { get; private set; }

        public List<Backup> Backups { get; private set; }

        private string AppleId { get; set; }
        private string InitialAuthToken { get; set; }

        public Account( string appleId )
        {
            this.AppleId = appleId;
        }

        public Task Authenticate( string password )
        {
            // A missing key or wrong type in the response throws inside the task and faults it,
            // and the properties keep their earlier values.
            var task = new Task( () =>
            {
                var url = ICloudSetupUrl + "/authenticate/" + this.AppleId;
                var response = HttpRequest.RequestPList( "GET", url, this.AppleId, password, BasicHeaders );
                var info = (Dictionary<string, object>)response[ "appleAccountInfo" ];
                this.AccountId = (string)info[ "dsid" ];
                var tokens = (Dictionary<string, object>)response[ "tokens" ];
                this.InitialAuthToken = (string)tokens[ "mmeAuthToken" ];
            } );
            task.Start();
            return task;
        }

        public Task DownloadBackupDeviceList()
        {
            var task = new Task( () =>
            {
                // Order matters: the settings call sets MainAuthToken and BackupUrl, which the
                // device-list request needs.
                this.RequestAccountSettings();
                this.RequestBackupDeviceList();
            } );
            task.Start();
            return task;
        }

        private void RequestAccountSettings()
        {
            var url = ICloudSetupUrl + "/get_account_settings";
            // This step signs in with the account ID and initial token in place of the Apple ID
            // and password.
            var response = HttpRequest.RequestPList( "GET", url, this.AccountId, this.InitialAuthToken, BasicHeaders );
            var tokens = (Dictionary<string, object>)response[ "tokens" ];
            this.MainAuthToken = (string)tokens[ "mmeAuthToken" ];
            var mobileMe = (Dictionary<string, object>)response[ "com.apple.mobileme" ];
            var backupInfo = (Dictionary<string, object>)mobileMe[ "com.apple.Dataclass.Backup" ];
            // "/mbs" is appended to the advertised backup base URL; the device list is then
            // requested under it with the account ID.
            this.BackupUrl = (string)backupInfo[ "url" ] + "/mbs";
            var contentInfo = (Dictionary<string, object>)mobileMe[ "com.apple.Dataclass.Content" ];
            this.ContentUrl = (string)contentInfo[ "url" ];
        }

        private void RequestBackupDeviceList()
        {
            string url = this.BackupUrl + "/" + this.AccountId;
            Dictionary<string, string> headers = Backup.MobileBackupRequestHeaders( this.AccountId, this.MainAuthToken );
            // The response is decoded as a protobuf message, and each backup UDID becomes a Backup
            // that keeps a reference back to this account.
            ICloudBackup.MBSBackupDevices result = HttpRequest.RequestProtoBufObject<ICloudBackup.MBSBackupDevices>( "GET", url, null, headers );
            this.Backups = result.backupUDIDs.Select( ( b ) => new Backup( this, b ) ).ToList();
        }
    }

}
