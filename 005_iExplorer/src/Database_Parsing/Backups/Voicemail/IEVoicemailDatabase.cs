/*
 * Reads the voicemail table from voicemail.db in HomeDomain and turns each row into an
 * IEFSIVoicemailItem built from a column-name-to-value dictionary. Changes to Voicemails raise
 * PropertyChanged, so bound views refresh. Parsing depends on the address book having been parsed
 * first.
 */
using iExplorer.Utilities;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SQLite;
using System.Linq;
using System.Runtime.CompilerServices;

namespace iExplorer.Database_Parsing.Backups.Voicemail
{
    public class IEVoicemailDatabase : IEBackupParser, IEBackupParserProtocol, INotifyPropertyChanged
    {
        private List<IEFSIVoicemailItem> _voicemails;
        public List<IEFSIVoicemailItem> Voicemails
        {
            get { return _voicemails; }
            private set {
                // Reassigning the same list reference raises no notification.
                if (Equals(_voicemails, value)) return;
                _voicemails = value;
                OnPropertyChanged();
            }
        }

        public IEVoicemailDatabase(IEBackupFSI backupRootFSI) : base(backupRootFSI)
        {
            
        }

        public override void BeginParsing()
        {
            // If the backup has no voicemail database, Voicemails stays null and nothing is
            // raised.
            string voicemailDBPath = BackupRootFSI.GetCachedBackupFile("HomeDomain", "Library/Voicemail/voicemail.db");
            if (voicemailDBPath != null)
            {
                ParseVoiceMailBackup(voicemailDBPath);
            }
        }

        private void ParseVoiceMailBackup(string voicemailDBPath)
        {

            // A cached path that is missing on disk throws instead of yielding an empty list.
            if (!System.IO.File.Exists(voicemailDBPath))
            {
                throw new System.ApplicationException("Voicemail database was not found.");
            }
                
            Voicemails = new List<IEFSIVoicemailItem>();

            using (var connection = new SQLiteConnection(ParserUtilities.SqliteConnectionString(voicemailDBPath)))
            {
                connection.Open();

                using (var command = new SQLiteCommand("SELECT * FROM voicemail", connection))
                {
                    using (var reader = command.ExecuteReader())
                    {
                        // Column names are read once before the loop. Each row is then copied by
                        // name into its own dictionary.
                        var keys = reader.GetValues().AllKeys;
                        while (reader.Read())
                        {
                            Voicemails.Add(new IEFSIVoicemailItem(BackupRootFSI, keys.ToDictionary(c => c, c => reader[c])));
                        }
                    }
                }

            }

            OnPropertyChanged(nameof(Voicemails));
        }

        public override FileSystemItem GetActiveFSI()
        {
            return BackupRootFSI.fsi_Voicemail;
        }

        public override bool RequiresAddressBookParsed => true;
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// CallerMemberName fills the name from the caller, so the setter reports "Voicemails".
        /// </summary>
        public void OnPropertyChanged([CallerMemberName] string name = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
