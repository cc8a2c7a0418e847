/*
 * Reads Notes data from the newer layout, where accounts, folders, notes and attachments are all
 * rows of ZICCLOUDSYNCINGOBJECT, told apart by which columns are set. LoadAccountsAndFolders fills
 * AccountsById and then FoldersById, attaches folders to accounts, sets note counts, adds an
 * aggregate folder where an account has several folders and drops empty trash folders. Later calls
 * load a folder's notes, a note's data blob and its attachments with their media and preview rows.
 * Several queries choose table and column names by checking which ones exist in the schema.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Windows;
using iExplorer.Database_Parsing.Backups.Notes.Account;
using iExplorer.Database_Parsing.Backups.Notes.Notes;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes.DB_Reader
{
    public class IOS9DbReader : NoteDbReader
    {
        public IEBackupFSI BackupFSI { get; }
        private string DBPath { get; }
        public NoteDecryptor Decryptor { get; }
        /// <summary>
        /// Maps an account Z_PK to its account; LoadFolders uses it to attach each folder to its
        /// parent.
        /// </summary>
        private Dictionary<long, NoteAccount> AccountsById { get; } = new Dictionary<long, NoteAccount>();
        /// <summary>
        /// Maps a folder ID to its folder so note counts can be applied; aggregate folders are
        /// added here and removed trash folders are taken out.
        /// </summary>
        private Dictionary<long, NoteFolder> FoldersById { get; } = new Dictionary<long, NoteFolder>();

        public IOS9DbReader(IEBackupFSI backupFSI, string dbPath, NoteDecryptor decryptor)
        {
            BackupFSI = backupFSI;
            DBPath = dbPath;
            Decryptor = decryptor;
        }

        public bool DbExists => DBPath != null && File.Exists(DBPath);

        /// <summary>
        /// Accounts must be loaded first, because LoadFolders attaches folders only to accounts
        /// already in AccountsById.
        /// </summary>
        public IEnumerable<NoteAccount> LoadAccountsAndFolders()
        {
            var accounts = LoadAccounts();
            LoadFolders();
            return accounts;
        }

        private IEnumerable<NoteAccount> LoadAccounts()
        {
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                // Any row that has a ZACCOUNTTYPE value is taken as an account.
                string query = "SELECT * FROM ZICCLOUDSYNCINGOBJECT WHERE ZACCOUNTTYPE IS NOT NULL";
                using (var command = new SQLiteCommand(query, conn))
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var acct = new IOS9NoteAccount(SQLiteHelper.RowToDictionaryDT(reader));
                        AccountsById[acct.AccountID] = acct;
                    }
                }
            }

            return AccountsById.Values;
        }

        private void LoadFolders()
        {
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();

                // The column that links a folder to its account differs between schemas: ZACCOUNT4
                // is used when it exists, otherwise ZACCOUNT3.
                var folderParentCol = SQLiteHelper.ColumnExists("ZICCLOUDSYNCINGOBJECT", "ZACCOUNT4", conn)
                    ? "ZACCOUNT4"
                    : "ZACCOUNT3";

                string query = $"SELECT * FROM ZICCLOUDSYNCINGOBJECT WHERE ZFOLDERTYPE IS NOT NULL";
                using (var command = new SQLiteCommand(query, conn))
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var folder = new IOS9NoteFolder(this, SQLiteHelper.RowToDictionaryDT(reader));
                        // Every folder row is kept here, even when its parent is not a loaded
                        // account and it gets attached nowhere.
                        FoldersById[folder.FolderID] = folder;

                        var accountID = (long)reader[folderParentCol];
                        if (AccountsById.ContainsKey(accountID))
                        {
                            AccountsById[accountID].AddChild(folder);
                        }
                    }
                }

                // Order matters: counts must be set before RemoveEmptyTrashFolders tests
                // ChildrenCount, and the aggregate folder is decided before empty trash folders
                // are removed, so an account with one folder plus an empty trash still gets one.
                LoadIOS9NoteCounts(conn);
                CreateIOS9AggregateFolders();
                RemoveEmptyTrashFolders();
            }
        }

        private string BuildNotesQuery(SQLiteConnection conn, NoteFolder folder)
        {
            // When ZFOLDER exists, a note's folder is read from it; otherwise a join table is
            // used, Z_11NOTES when it exists and Z_12NOTES if not, each with its matching note and
            // folder columns.
            if (SQLiteHelper.ColumnExists("ZICCLOUDSYNCINGOBJECT", "ZFOLDER", conn))
            {
                return
                    $@"SELECT cso.* FROM ZICCLOUDSYNCINGOBJECT cso
                  WHERE ZFOLDER = {folder.FolderID}";
            }
            else
            {
                var iOS12 = SQLiteHelper.TableExists("Z_11NOTES", conn);
                return $@"SELECT cso.* FROM ZICCLOUDSYNCINGOBJECT cso
                INNER JOIN {(iOS12 ? "Z_11NOTES" : "Z_12NOTES")} nxf ON
                  cso.Z_PK = nxf.{(iOS12 ? "Z_8NOTES" : "Z_9NOTES")}
                WHERE nxf.{(iOS12 ? "Z_11FOLDERS" : "Z_12FOLDERS")} = {folder.FolderID}";
            }
        }

        public override List<Note> LoadNotesForFolder(NoteFolder folder)
        {
            var result = new List<Note>();
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                using (var command = new SQLiteCommand(BuildNotesQuery(conn, folder), conn))
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Every returned note points to the folder that was passed in.
                        var note = new IOS9Note(BackupFSI, SQLiteHelper.RowToDictionaryDT(reader));
                        result.Add(note);
                        note.Parent = folder;
                    }
                }
            }

            return result;
        }

        private string BuildNoteCountsQuery(SQLiteConnection conn)
        {
            // Yields one row per folder, with the folder ID and its note count, using the same two
            // schema cases as BuildNotesQuery; a folder with no notes produces no row.
            if (SQLiteHelper.ColumnExists("ZICCLOUDSYNCINGOBJECT", "ZFOLDER", conn))
            {
                return
                    @"SELECT ZFOLDER, COUNT(Z_PK)
                 FROM ZICCLOUDSYNCINGOBJECT
                 WHERE ZFOLDER IS NOT NULL
                 GROUP BY ZFOLDER";
            }
            else
            {
                var iOS12 = SQLiteHelper.TableExists("Z_11NOTES", conn);
                var folderIdCol = iOS12 ? "Z_11FOLDERS" : "Z_12FOLDERS";
                var noteIdCol = iOS12 ? "Z_8NOTES" : "Z_9NOTES";
                return $@"SELECT {folderIdCol}, COUNT({noteIdCol})
                FROM {(iOS12 ? "Z_11NOTES" : "Z_12NOTES")}
                GROUP BY {folderIdCol}";
            }
        }

        private void LoadIOS9NoteCounts(SQLiteConnection conn)
        {
            using (var command = new SQLiteCommand(BuildNoteCountsQuery(conn), conn))
            using (var reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    // Column 0 is a folder ID and column 1 is its count; a folder with no row
                    // keeps whatever count it already had.
                    FoldersById[reader.GetInt64(0)].ChildrenCount = reader.GetInt32(1);
                }
            }
        }

        private void CreateIOS9AggregateFolders()
        {
            // Only accounts with more than one folder get the extra AllNoteFolder, which is also
            // registered in FoldersById under its own FolderID.
            AccountsById
                .Values.Where(a => a.Children.Count() > 1)
                .ForEach(account =>
                {
                    var allFolder = new AllNoteFolder();
                    account.AddChild(allFolder);
                    FoldersById[allFolder.FolderID] = allFolder;
                });
        }

        private void RemoveEmptyTrashFolders()
        {
            foreach (var account in AccountsById.Values)
            {
                // ToList collects the matches before any removal, so the loop does not enumerate
                // Children while changing it.
                foreach (var folder in account.Children.Where(f => f.FolderType == NoteFolder.Type.Trash && f.ChildrenCount == 0).ToList())
                {
                    account.RemoveChild(folder);
                    FoldersById.Remove(folder.FolderID);
                }
            }
        }

        /// <summary>
        /// Returns the ZDATA blob of the note's ZICNOTEDATA row; a NULL column and a missing row
        /// both give null, because ExecuteScalar returns DBNull for the first and null for the
        /// second.
        /// </summary>
        public byte[] LoadNoteData(IOS9Note note)
        {
            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                string query = "SELECT ZDATA FROM ZICNOTEDATA WHERE Z_PK = @noteDataId";
                using (var command = new SQLiteCommand(query, conn))
                {
                    command.Parameters.AddWithValue("@noteDataId", note.NoteDataId);
                    object result = command.ExecuteScalar();
                    return result == DBNull.Value ? null : (byte[]) result;
                }
            }
        }

        /// <summary>
        /// Reads the note's attachment rows and skips any row for which CreateAttachment returns
        /// null, keying the rest by UUID so that later duplicates replace earlier ones; it then
        /// fills each attachment's media and preview rows on the same connection.
        /// </summary>
        public Dictionary<string, IOS9NoteAttachment> LoadNoteAttachments(IOS9Note note)
        {
            var result = new Dictionary<string, IOS9NoteAttachment>();

            using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBPath)))
            {
                conn.Open();
                string query = "SELECT * FROM ZICCLOUDSYNCINGOBJECT WHERE ZNOTE = @noteId";
                using (var command = new SQLiteCommand(query, conn))
                {
                    command.Parameters.AddWithValue("@noteId", note.NoteID);
                    using (var reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var attachment = IOS9NoteAttachment.CreateAttachment(SQLiteHelper.RowToDictionaryDT(reader));
                            if (attachment != null)
                            {
                                result[attachment.UUID] = attachment;
                            }
                        }
                    }
                }

                foreach (var attachment in result.Values)
                {
                    // An attachment with no media row ID keeps MediaDbRow unset, and so does one
                    // whose ID matches no row.
                    if (attachment.MediaRowID != null)
                    {
                        using (var mediaCmd = new SQLiteCommand($"SELECT * FROM ZICCLOUDSYNCINGOBJECT WHERE Z_PK = {attachment.MediaRowID}", conn))
                        using (var mediaReader = mediaCmd.ExecuteReader())
                        {
                            if (mediaReader.Read())
                                attachment.MediaDbRow = SQLiteHelper.RowToDictionaryDT(mediaReader);
                        }
                    }

                    // The preview source depends on the schema: the Z_4PREVIEWIMAGES join table
                    // when it exists, otherwise rows that point at the attachment through
                    // ZATTACHMENT.
                    var previewQuery = SQLiteHelper.TableExists("Z_4PREVIEWIMAGES", conn)
                        ? IOS9PreviewQuery(attachment)
                        : IOS10PreviewQuery(attachment);
                    
                    double maxSide = 0;
                    using (var previewCmd = new SQLiteCommand(previewQuery, conn))
                    using (var previewReader = previewCmd.ExecuteReader())
                    {
                        while (previewReader.Read())
                        {
                            var candidateRow = SQLiteHelper.RowToDictionaryDT(previewReader);
                            var side = (double?)candidateRow.ValueOrDefault("ZWIDTH") ?? 0;
                            // Keeps the widest preview: with >= a later row wins a tie, and a row
                            // without ZWIDTH counts as 0. For widths 100, 300 and 300 the third
                            // row is kept, and if no row has a width the last row is kept.
                            if (side >= maxSide)
                            {
                                maxSide = side;
                                attachment.PreviewDbRow = candidateRow;
                            }
                        }
                    }
                }
            }

            return result;
        }

        private static string IOS9PreviewQuery(IOS9NoteAttachment attachment)
        {
            // Joins through Z_4PREVIEWIMAGES to find the preview rows for this attachment's
            // AttachmentID.
            return
                $@"SELECT cso.* FROM ZICCLOUDSYNCINGOBJECT cso INNER JOIN Z_4PREVIEWIMAGES pi on pi.Z_5PREVIEWIMAGES = cso.Z_PK " +
                $"WHERE Z_4ATTACHMENTS = {attachment.AttachmentID}";
        }

        public static string IOS10PreviewQuery(IOS9NoteAttachment attachment)
        {
            // Selects rows whose ZATTACHMENT is this attachment, leaving out those whose
            // ZIDENTIFIER ends in -1.
            return
                $@"SELECT * FROM ZICCLOUDSYNCINGOBJECT
                WHERE ZATTACHMENT = {attachment.AttachmentID}
                AND ZIDENTIFIER NOT LIKE '%-1'";
        }
    }
}
