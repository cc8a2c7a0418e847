/*
 * Parses a backup's Messages database. BeginParsing finds sms.db among the cached backup files,
 * picks a reader that suits the schema, and stores the chats it returns in GroupList. The
 * GroupList setter raises change notifications for GroupList and for IsLoaded, which is derived
 * from it. The parser declares that the address book must be parsed first, because handles and
 * messages look up contacts through it.
 */
using iExplorer.Utilities;

using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.SMS {
    public class IESMSDatabase
        : IEBackupParser
        , IEBackupParserProtocol
        , System.ComponentModel.INotifyPropertyChanged {
        
        List<Chat> groupList;
        public List<Chat> GroupList
        {
            get
            {
                return groupList;
            }

            set
            {
                // Setting the same list again, or null over null, raises no notifications.
                if (object.Equals(groupList, value))
                {
                    return;
                }

                groupList = value;
                // IsLoaded reads GroupList, so it is announced together with it.
                OnPropertyChanged("IsLoaded");
                OnPropertyChanged("GroupList");
            }
        }

        /// <summary>
        /// False when the list is null or empty.
        /// </summary>
        public bool IsLoaded => GroupList?.Count > 0;

		public IESMSDatabase(IEBackupFSI backupRootFSI)
            : base(backupRootFSI) {
		}

        public override void BeginParsing()
        {
            var dbPath = BackupRootFSI.GetCachedBackupFile("HomeDomain", "Library/SMS/sms.db");
            // A missing path or file throws, and GroupList keeps its previous value.
            if (dbPath == null || !System.IO.File.Exists(dbPath))
            {
                throw new System.Exception("Database not found");
            }
            GroupList = GetDBReader(dbPath).ReadChats();
        }

        private IMessagesDBReader GetDBReader(string dbPath)
        {
            // This short-lived connection only probes the schema and is disposed on return. A
            // handle table selects the V6 reader, which opens its own connection.
            using (var dbConn = new System.Data.SQLite.SQLiteConnection(Utilities.SQLiteHelper.GetPooledROConnString(dbPath))) {
                dbConn.Open();
                if (!Utilities.SQLiteHelper.TableExists("handle", dbConn)) {
                    return new MessagesDBReaderLegacy();
                } else {
                    return new MessagesDBReaderV6(this, dbPath);
                }
            }
        }

        public override FileSystemItem GetActiveFSI()
        {
            return BackupRootFSI.fsi_SMS;
        }

		public override bool RequiresAddressBookParsed {
			get { return true; }
		}
		
		#region PropertyChanged

		[field: System.NonSerialized()]
		public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

		public virtual void OnPropertyChanged(string propertyName) {
			// Copying the handler to a local keeps it from becoming null between the check and the
			// call if the last subscriber leaves.
			System.ComponentModel.PropertyChangedEventHandler handler = PropertyChanged;
			if (handler != null) handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
		}

		#endregion
	}
}
