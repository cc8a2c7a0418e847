/*
 * Reads Notes data from older SQLite stores in backups, opening a new connection for each call.
 * LegacyDbReader handles the simplest layout: one fixed account with a single folder that holds
 * every row of the note table. IOS4DbReader builds accounts from ZACCOUNT, keys them by store ID
 * and makes one folder for each store that has notes. It then loads notes, bodies and attachments
 * by store, body and note keys. Folder loading needs the accounts loaded first, because it builds
 * its query from the store IDs left in AccountsByStoreId.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using iExplorer.Database_Parsing.Backups.Notes.Account;
using iExplorer.Database_Parsing.Backups.Notes.Notes;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes.DB_Reader
{
    /// <summary>
    /// The folder-to-store map that LoadNotesForFolder prefers is filled only by the two public
    /// account-and-folder load methods.
    /// </summary>
    public class IOS4DbReader : LegacyDbReader, INotifyPropertyChanged
    {
        /// <summary>
        /// Accounts already read from a newer database; a remote legacy account whose display name
        /// matches one of these is skipped.
        /// </summary>
        private IEnumerable<NoteAccount> IOS9Accounts { get; }
        /// <summary>
        /// Maps a store Z_PK to its account; the keys form the IN list in LoadFolders, and the
        /// values are what both load methods return.
        /// </summary>
        private Dictionary<long, NoteAccount> AccountsByStoreId { get; } = new Dictionary<long, NoteAccount>();
        /// <summary>
        /// Lets LoadNotesForFolder query a folder's exact store, which for remote accounts can
        /// differ from the ZDEFAULTSTORE value that AccountID returns.
        /// </summary>
        private Dictionary<NoteFolder, long> StoreIdsByFolder { get; } = new Dictionary<NoteFolder, long>();

        public IOS4DbReader(IEBackupFSI backupFSI, string dbPath, IEnumerable<NoteAccount> iOS9Accts) : base(backupFSI, dbPath)
        {
            IOS9Accounts = iOS9Accts;
        }

        /// <summary>
        /// Loads every ZACCOUNT row and then builds folders for their default stores, so the
        /// accounts come back with their folders already attached.
        /// </summary>
        public IEnumerable<NoteAccount> LoadAllAccountsAndFolders()
        {
            var accounts = LoadAccounts();
            LoadFolders();
            return accounts;
        }

        /// <summary>
        /// Follows the same order as LoadAllAccountsAndFolders but is limited to remote accounts
        /// that were not already loaded from the newer database.
        /// </summary>
        public IEnumerable<NoteAccount> LoadOnlyRemoteAccountsAndFolders()
        {
            var remoteAccounts = LoadOnlyRemoteAccounts();
            LoadFolders();
            return remoteAccounts;
        }

        private IEnumerable<NoteAccount> LoadAccounts()
        {
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                string query = "SELECT * FROM ZACCOUNT";
                using (var command = new SQLiteCommand(query, conn))
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var acct = new LegacyNoteAccount(SQLiteHelper.RowToDictionaryDT(reader));

                        // Keyed by the default store so that LoadFolders finds the notes stored
                        // there; if two accounts share a default store, only the later one is
                        // kept.
                        AccountsByStoreId[(long)reader["ZDEFAULTSTORE"]] = acct;
                    }
                }
            }

            return AccountsByStoreId.Values;
        }

        private IEnumerable<NoteAccount> LoadOnlyRemoteAccounts()
        {
            // The join gives one row for each store of each ZTYPE 1 account, so an account with
            // two stores becomes two entries, each keyed by its own store Z_PK.
            var query = @"SELECT a.*, s.Z_PK storeID FROM ZACCOUNT a
                       INNER JOIN ZSTORE s ON a.Z_PK = s.ZACCOUNT
                       WHERE ZTYPE = 1";
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                using (var command = new SQLiteCommand(query, conn))
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var acct = new LegacyNoteAccount(SQLiteHelper.RowToDictionaryDT(reader));
                        if (AccountWasAlreadyLoaded(acct))
                            continue;

                        // The returned collection is the live Values view of the map, so it also
                        // holds any accounts that earlier load calls on this reader put there.
                        AccountsByStoreId[(long) reader["storeID"]] = acct;
                    }
                }
            }

            return AccountsByStoreId.Values;
        }

        private void LoadFolders()
        {
            // Groups notes by store, so only stores with at least one note get a row and a folder;
            // for example, stores 3 and 7 holding 5 and 0 notes give one folder, for store 3, with
            // ChildrenCount 5.
            var query = "SELECT ZSTORE, COUNT(Z_PK) noteCount FROM ZNOTE WHERE ZSTORE IN (" + string.Join(",", AccountsByStoreId.Keys) + ") GROUP BY ZSTORE";
            var folders = new List<NoteFolder>();

            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                using (var command = new SQLiteCommand(query, conn))
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Every ZSTORE in the result came from the IN list built from these keys,
                        // so this lookup finds the account keyed by it.
                        var account = AccountsByStoreId[(long)reader["ZSTORE"]];

                        var folder =
                            new LegacyNoteFolder(this, account)
                            {
                                ChildrenCount = Convert.ToInt32(reader["noteCount"]),
                            };
                        folders.Add(folder);
                        // Records the store so that LoadNotesForFolder can query it directly
                        // instead of falling back to the account's AccountID.
                        StoreIdsByFolder[folder] = (long)reader["ZSTORE"];

                        account.AddChild(folder);
                    }
                }
            }
        }

        public override List<Note> LoadNotesForFolder(NoteFolder folder)
        {
            var result = new List<Note>();
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                // The folder's own store is used when known. Otherwise AccountID, the account's
                // ZDEFAULTSTORE value and the same kind of key as ZNOTE.ZSTORE, is used.
                string query = StoreIdsByFolder.ContainsKey(folder)
                    ? $"SELECT * FROM ZNOTE WHERE ZSTORE = {StoreIdsByFolder[folder]}"
                    : $"SELECT * FROM ZNOTE WHERE ZSTORE = {folder.Parent.AccountID}";
                using (var command = new SQLiteCommand(query, conn))
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Every note gets the passed folder as its parent, whichever store the
                        // query used.
                        var note = new IOS4Note(BackupFSI, SQLiteHelper.RowToDictionaryDT(reader)) { Parent = folder };
                        result.Add(note);
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Overrides the base version, which reads note_bodies, and instead reads ZCONTENT from
        /// ZNOTEBODY by the note's BodyId, converting the scalar with ToString.
        /// </summary>
        public override string LoadNoteBody(LegacyNote note)
        {
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                string query = "SELECT ZCONTENT FROM ZNOTEBODY WHERE Z_PK = @bodyId";
                using (var command = new SQLiteCommand(query, conn))
                {
                    command.Parameters.AddWithValue("@bodyId", note.BodyId);
                    return command.ExecuteScalar().ToString();
                }
            }
        }

        /// <summary>
        /// True when any account given at construction has the same DisplayName; no other field is
        /// compared, so two different accounts with equal names count as the same.
        /// </summary>
        private bool AccountWasAlreadyLoaded(NoteAccount accountToCheck)
        {
            return IOS9Accounts.Where(a => a.DisplayName == accountToCheck.DisplayName).Any();
        }

        /// <summary>
        /// Returns attachments keyed by AttachmentUUID, where a later row with the same UUID
        /// replaces the earlier one; a database without a ZNOTEATTACHMENT table gives an empty
        /// dictionary.
        /// </summary>
        public Dictionary<string, LegacyNoteAttachment> LoadNoteAttachments(IOS4Note note)
        {
            Dictionary<string, LegacyNoteAttachment> result = new Dictionary<string, LegacyNoteAttachment>();

            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                if (!SQLiteHelper.TableExists("ZNOTEATTACHMENT", conn))
                    return result;

                string noteStoreUUID = null;
                // Reads the store UUID once from Z_METADATA and passes it to every attachment
                // built in this call; ExecuteScalar takes the first column of the first row.
                using (var uuidCommand = new SQLiteCommand("SELECT Z_UUID FROM Z_METADATA", conn))
                {
                    noteStoreUUID = uuidCommand.ExecuteScalar().ToString();
                }

                string query = "SELECT * FROM ZNOTEATTACHMENT WHERE ZNOTE = @noteId";
                using (var command = new SQLiteCommand(query, conn))
                {
                    command.Parameters.AddWithValue("@noteId", note.NoteId);
                    using (var reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var dict = SQLiteHelper.RowToDictionaryDT(reader);
                            var attachment = new LegacyNoteAttachment(noteStoreUUID, dict);
                            result[attachment.AttachmentUUID] = attachment;
                        }
                    }
                }
            }

            return result;
        }

        #region NotifyPropertyChange

        /// <summary>
        /// NonSerialized leaves the subscriber list out when the reader is serialized; the field is
        /// changed only through the compare-and-swap loops below.
        /// </summary>
        [field: NonSerialized]private PropertyChangedEventHandler propertyChangedHandlers;
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                PropertyChangedEventHandler expected, updated;
                var current = this.propertyChangedHandlers;
                // Lock-free add: combines the handler into the list last seen and swaps only if
                // the field still holds that list; if another thread changed the field in between,
                // the loop retries with the value CompareExchange returned.
                do
                {
                    expected = current;
                    updated = (PropertyChangedEventHandler)Delegate.Combine(expected, value);
                    current = System.Threading.Interlocked.CompareExchange(ref this.propertyChangedHandlers, updated, expected);
                } while ((object)current != (object)expected);
            }

            remove
            {
                PropertyChangedEventHandler expected, updated;
                var current = this.propertyChangedHandlers;
                // The same retry loop as add, using Delegate.Remove; removing a handler that is
                // not subscribed leaves the list unchanged.
                do
                {
                    expected = current;
                    updated = (PropertyChangedEventHandler)Delegate.Remove(expected, value);
                    current = System.Threading.Interlocked.CompareExchange(ref this.propertyChangedHandlers, updated, expected);
                } while ((object)current != (object)expected);
            }
        }

        public virtual void OnPropertyChanged(string propertyName)
        {
            // Copying the field to a local means a handler removed on another thread after the
            // null check cannot make this call throw.
            var handler = this.propertyChangedHandlers;
            if (handler == null)
                return;

            handler(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion NotifyPropertyChange
    }

    /// <summary>
    /// Reader for the oldest layout, with note and note_bodies tables; it also holds the path, the
    /// file access and the body loading that IOS4DbReader builds on.
    /// </summary>
    public class LegacyDbReader : NoteDbReader
    {
        protected IEBackupFSI BackupFSI { get; }
        protected string DBPath { get; }
        /// <summary>
        /// Built from a null row, so it reports AccountID 0, a Remote type and the name Notes; the
        /// folder that LoadFolders creates hangs under this single instance.
        /// </summary>
        private LegacyNoteAccount Account { get; } = new LegacyNoteAccount(null);

        public LegacyDbReader(IEBackupFSI backupFSI, string dbPath)
        {
            BackupFSI = backupFSI;
            DBPath = dbPath;
        }

        public bool DbExists => DBPath != null && File.Exists(DBPath);

        /// <summary>
        /// Runs LoadFolders, which attaches a folder to Account, and returns that one account.
        /// </summary>
        public IEnumerable<NoteAccount> LoadAccountsAndFolders()
        {
            LoadFolders();
            return new List<NoteAccount> { Account };
        }

        private void LoadFolders()
        {
            var folder = new LegacyNoteFolder(this, Account);
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                using (var command = new SQLiteCommand("SELECT COUNT(*) FROM note", conn))
                {
                    // The one folder stands for the whole note table, so its count is the table's
                    // full row count.
                    folder.ChildrenCount = Convert.ToInt32(command.ExecuteScalar());
                }
            }

            Account.AddChild(folder);
        }

        /// <summary>
        /// Ignores which folder is passed and returns every row of note with that folder as parent,
        /// which fits the single folder that LoadFolders creates.
        /// </summary>
        public override List<Note> LoadNotesForFolder(NoteFolder folder)
        {
            var result = new List<Note>();
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                using (var command = new SQLiteCommand("SELECT * FROM note", conn))
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var note = new LegacyNote(BackupFSI, SQLiteHelper.RowToDictionaryDT(reader)) { Parent = folder };
                        result.Add(note);
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Virtual so that IOS4DbReader can read its own body table; here the body comes from the
        /// note_bodies row whose note_id equals the note's BodyId.
        /// </summary>
        public virtual string LoadNoteBody(LegacyNote note)
        {
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                string query = "SELECT data FROM note_bodies WHERE note_id = @bodyId";
                using (var command = new SQLiteCommand(query, conn))
                {
                    command.Parameters.AddWithValue("@bodyId", note.BodyId);
                    return command.ExecuteScalar().ToString();
                }
            }
        }
    }
}
