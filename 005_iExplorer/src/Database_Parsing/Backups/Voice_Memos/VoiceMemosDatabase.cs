/*
 * Gathers voice memos from three MediaDomain files in a backup: the cloud recordings database, the
 * older recordings database, and the asset manifest plist. Each memo is wrapped in an
 * IEFSIVoiceMemoItem. BeginParsing reads the sources in priority order. The cloud memos fill
 * VoiceMemos first, and each later source adds only memos whose MemoPath is not already present. A
 * missing source contributes nothing. VoiceMemos stays null until BeginParsing runs.
 */
using iExplorer.PlistCS;
using iExplorer.File_System_Item.Backups.Voice_Memos;
using iExplorer.Utilities;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using System;

namespace iExplorer.Database_Parsing.Backups.Voice_Memos
{
    public class VoiceMemosDatabase : IEBackupParser, IEBackupParserProtocol
    {
        /// <summary>
        /// Null until BeginParsing assigns it.
        /// </summary>
        public List<IEFSIVoiceMemoItem> VoiceMemos { get; private set; }

        public VoiceMemosDatabase(IEBackupFSI backupRootFSI) : base(backupRootFSI)
        {
            
        }
        
        public override void BeginParsing()
        {
            // All three paths are looked up before any reading. Each reader accepts a null path.
            string mediaDomainBackupFile1 = BackupRootFSI.GetCachedBackupFile("MediaDomain", "/Media/Recordings/CloudRecordings.db");
            string mediaDomainBackupFile2 = BackupRootFSI.GetCachedBackupFile("MediaDomain", "/Media/Recordings/Recordings.db");
            string mediaDomainBackupFile3 = BackupRootFSI.GetCachedBackupFile("MediaDomain", "/Media/Recordings/AssetManifest.plist");

            // The cloud list becomes VoiceMemos itself, so its entries win over any later source
            // with the same MemoPath.
            VoiceMemos = ReadVoiceMemosFromCloudDB(mediaDomainBackupFile1);

            List<IEFSIVoiceMemoItem> voiceMemosFromDB = ReadVoiceMemosFromDB(mediaDomainBackupFile2);
            // ToList evaluates the filter before AddRange. So each memo is checked only against
            // earlier sources, and two rows from the same source with one path both stay.
            VoiceMemos.AddRange(voiceMemosFromDB.Where(m => !VoiceMemos.Select(v => v.MemoPath).Contains(m.MemoPath)).ToList());

            List<IEFSIVoiceMemoItem> voiceMemosFromPList = ReadVoiceMemosFromPList(mediaDomainBackupFile3);
            // The plist memos are checked against both database sources.
            VoiceMemos.AddRange(voiceMemosFromPList.Where(m => !VoiceMemos.Select(v => v.MemoPath).Contains(m.MemoPath)).ToList());
        }

        private List<IEFSIVoiceMemoItem> ReadVoiceMemosFromPList(string plistPath)
        {
            List<VoiceMemo> memos = new List<VoiceMemo>();

            // A source the backup lacks (null path) gives no memos.
            if (plistPath == null) return new List<IEFSIVoiceMemoItem>();
            // The root must be a dictionary keyed by recording file name. Any other root gives no
            // memos.
            var root = Plist.readPlist(plistPath) as Dictionary<string, object>;
            if (root == null) return new List<IEFSIVoiceMemoItem>();

            foreach (var item in root)
            {
                // The name is null when the entry is not a dictionary or has no string "name".
                // PListVoiceMemo then falls back to "Recording".
                string name = (item.Value as Dictionary<string, object>)?.ValueOrDefault("name") as string;

                memos.Add(new PListVoiceMemo(item.Key, name));
            }

            return memos.Select(m => new IEFSIVoiceMemoItem(BackupRootFSI, m)).ToList();
        }

        /// <summary>
        /// Opens a pooled read-only connection and turns each ZCLOUDRECORDING row into a dictionary
        /// for DBVoiceMemo.
        /// </summary>
        private List<IEFSIVoiceMemoItem> ReadVoiceMemosFromCloudDB(string dbPath)
        {
            List<VoiceMemo> memos = new List<VoiceMemo>();
            if (dbPath == null) return new List<IEFSIVoiceMemoItem>();

            using (var connection = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(dbPath)))
            {
                connection.Open();
                using (var command = new SQLiteCommand("SELECT * FROM ZCLOUDRECORDING", connection))
                {
                    using (SQLiteDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            memos.Add(new DBVoiceMemo(reader.RowToDictionaryDT()));
                        }
                    }
                }
            }

            return memos.Select(m => new IEFSIVoiceMemoItem(BackupRootFSI, m)).ToList();
        }

        /// <summary>
        /// Same as ReadVoiceMemosFromCloudDB, but it reads the ZRECORDING table.
        /// </summary>
        private List<IEFSIVoiceMemoItem> ReadVoiceMemosFromDB(string dbPath)
        {
            List<VoiceMemo> memos = new List<VoiceMemo>();
            if (dbPath == null) return new List<IEFSIVoiceMemoItem>();

            using (var connection = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(dbPath)))
            {
                connection.Open();
                using (var command = new SQLiteCommand("SELECT * FROM ZRECORDING", connection))
                {
                    using (SQLiteDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            memos.Add(new DBVoiceMemo(reader.RowToDictionaryDT()));
                        }
                    }
                }
            }

            return memos.Select(m => new IEFSIVoiceMemoItem(BackupRootFSI, m)).ToList();
        }

        public override FileSystemItem GetActiveFSI()
        {
            return BackupRootFSI.fsi_VoiceMemos;
        }
    }
}
