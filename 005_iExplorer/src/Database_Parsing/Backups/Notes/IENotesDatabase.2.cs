/*
 * Reads the Notes database from an iOS backup into a list of note items, handling both the
 * notes.sqlite layout and the older notes.db layout. BeginParsing finds the database file inside
 * the backup and passes its local path to one of two parsers. Each parser reads every body row
 * into a lookup keyed by id and closes that connection. It then reads the note rows and joins each
 * one to its body. The finished list is assigned to _notes only as the last step.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data.SQLite;

using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes
{
    class IENotesDatabase : IEBackupParser, IEBackupParserProtocol
    {
        /// <summary>
        /// Replaced as a whole at the end of each successful parse; until one finishes it keeps its
        /// earlier value, which is null at first.
        /// </summary>
        public List<IENoteBackupItem> _notes;
        public List<IENoteBackupItem> Notes { get { return _notes; } }

        public IENotesDatabase(IEBackupFSI backupRootFSI) : base(backupRootFSI) { }

        /// <summary>
        /// The current file is preferred. The legacy file is tried only when the backup has no
        /// entry for the current path. If the current entry exists but has an empty local path,
        /// nothing is parsed and _notes keeps its previous value.
        /// </summary>
        public override void BeginParsing()
        {
            string notesDBPathCurrent = "Library/Notes/notes.sqlite";
            string notesDBPathLegacy = "Library/Notes/notes.db";
            IEBackupExplorerFSI explorerFSI = _backupRootFSI.fsi_BackupExplorer;

            IEBackupPathFSI notesPathFSI = explorerFSI.GetBackupPathFSI("HomeDomain", notesDBPathCurrent);
            IEBackupPathFSI notesLegacyPathFSI = explorerFSI.GetBackupPathFSI("HomeDomain", notesDBPathLegacy);

            if (notesPathFSI != null) // current
            {
                string notesPath = notesPathFSI.LocalPath;
                if (!String.IsNullOrEmpty(notesPath))
                    parseCurrentNotesDB(notesPath);
            }
            else if (notesLegacyPathFSI != null)
            {
                string notesPath = notesLegacyPathFSI.LocalPath;
                if (!String.IsNullOrEmpty(notesPath))
                    parseOldNotesDB(notesPath);
            }
        }

        /// <summary>
        /// Bodies and notes are read in two separate passes because a note row refers to its body
        /// only by id: ZBODY on a ZNOTE row must equal a Z_PK in ZNOTEBODY.
        /// </summary>
        public void parseCurrentNotesDB(string dbPath)
        {
            if (dbPath == null)
                throw new ApplicationException("The notes database cannot be nothing.");

            if (!File.Exists(dbPath))
                throw new ApplicationException("The notes database could not be found: " + dbPath.ToString());

            SQLiteConnection dbConnection = null;
            SQLiteCommand noteBodySQLCommand = null;
            List<IENoteBackupItem> notes = new List<IENoteBackupItem>();

            // ParserUtilities gets the table name and fills the ref connection and command. Both
            // are passed by ref again for the second query below.
            SQLiteDataReader ZNOTEBODYReader = ParserUtilities.SQLConnectCommandExecute(dbPath, "ZNOTEBODY", ref dbConnection, ref noteBodySQLCommand);
            Dictionary<UInt32, String> noteBodyLookup = new Dictionary<UInt32, String>();

            if (ZNOTEBODYReader != null)
            {
                while (ZNOTEBODYReader.Read())
                {
                    UInt32 rowID = ParserUtilities.PolishRawSQLUInt(ZNOTEBODYReader["Z_PK"]);
                    String noteBody = ParserUtilities.ConvertSQLToString(ZNOTEBODYReader["ZCONTENT"]);

                    // Dictionary.Add throws ArgumentException if a Z_PK value repeats.
                    noteBodyLookup.Add(rowID, noteBody);
                }

                dbConnection.Close(); //close previous connection

                SQLiteDataReader notesDataReader = ParserUtilities.SQLConnectCommandExecute(dbPath, "ZNOTE", ref dbConnection, ref noteBodySQLCommand);
                if (notesDataReader != null)
                {
                    // Column ordinals are resolved once before the loop, so GetDouble can read
                    // both date columns by index on every row.
                    Int32 col_dateCreated = ParserUtilities.colIndexForName("ZCREATIONDATE", ref notesDataReader);
                    Int32 col_dateModified = ParserUtilities.colIndexForName("ZMODIFICATIONDATE", ref notesDataReader);

                    while (notesDataReader.Read())
                    {
                        IENoteBackupItem newNote = new IENoteBackupItem();
                        newNote._title = ParserUtilities.ConvertSQLToString(notesDataReader["ZTITLE"]);
                        UInt32 bodyRowID = ParserUtilities.PolishRawSQLUInt(notesDataReader["ZBODY"]);
                        // The indexer throws KeyNotFoundException when a note's ZBODY has no
                        // matching body row, which ends the parse of the whole database.
                        newNote.body = noteBodyLookup[bodyRowID];

                        double creationDouble = notesDataReader.GetDouble(col_dateCreated);
                        double modifiedDouble = notesDataReader.GetDouble(col_dateModified);
                        // ParserUtilities.PolishSQLDate turns the raw double values into DateTime.
                        // The legacy parser uses the same helper for its date columns.
                        newNote.dateCreated = ParserUtilities.PolishSQLDate(creationDouble);
                        newNote.dateModified = ParserUtilities.PolishSQLDate(modifiedDouble);

                        notes.Add(newNote);
                    }
                }
            }

            dbConnection.Close(); //note will see if connection is open and then close it as needed before opening a new one
            _notes = notes;
        }

        /// <summary>
        /// Same two-pass join as parseCurrentNotesDB, but over the legacy tables. note_bodies rows
        /// are keyed by note_id, and each Note row finds its body through its own ROWID rather than
        /// through a separate body column.
        /// </summary>
        public void parseOldNotesDB(string dbPath)
        {
            if (dbPath == null)
                throw new ApplicationException("The notes database cannot be nothing.");

            if (!File.Exists(dbPath))
                throw new ApplicationException("The notes database could not be found: " + dbPath.ToString());

            SQLiteConnection dbConnection = null;
            SQLiteCommand noteBodySQLCommand = null;
            List<IENoteBackupItem> notes = new List<IENoteBackupItem>();

            SQLiteDataReader noteBodiesReader = ParserUtilities.SQLConnectCommandExecute(dbPath, "note_bodies", ref dbConnection, ref noteBodySQLCommand);
            Dictionary<UInt32, String> noteBodyLookup = new Dictionary<UInt32, String>();

            if (noteBodiesReader != null)
            {
                while (noteBodiesReader.Read())
                {
                    UInt32 rowID = ParserUtilities.PolishRawSQLUInt(noteBodiesReader["note_id"]);
                    String noteBody = ParserUtilities.ConvertSQLToString(noteBodiesReader["data"]);

                    noteBodyLookup.Add(rowID, noteBody);
                }

                dbConnection.Close(); //close previous connection

                SQLiteDataReader notesDataReader = ParserUtilities.SQLConnectCommandExecute(dbPath, "Note", ref dbConnection, ref noteBodySQLCommand);
                if (notesDataReader != null)
                {
                    Int32 col_dateCreated = ParserUtilities.colIndexForName("creation_date", ref notesDataReader);
                    Int32 col_dateModified = ParserUtilities.colIndexForName("modification_date", ref notesDataReader);

                    while (notesDataReader.Read())
                    {
                        IENoteBackupItem newNote = new IENoteBackupItem();
                        newNote._title = ParserUtilities.ConvertSQLToString(notesDataReader["title"]);
                        UInt32 bodyRowID = ParserUtilities.PolishRawSQLUInt(notesDataReader["ROWID"]);
                        newNote.body = noteBodyLookup[bodyRowID];

                        double creationDouble = notesDataReader.GetDouble(col_dateCreated);
                        double modifiedDouble = notesDataReader.GetDouble(col_dateModified);
                        newNote.dateCreated = ParserUtilities.PolishSQLDate(creationDouble);
                        newNote.dateModified = ParserUtilities.PolishSQLDate(modifiedDouble);
                        
                        notes.Add(newNote);
                    }
                }
            }

            dbConnection.Close(); //note will see if connection is open and then close it as needed before opening a new one
            _notes = notes;
        }
        public override IEFileSystemItem GetActiveFSI()
        {
            return _backupRootFSI.fsi_Notes;
        }
    }
}
