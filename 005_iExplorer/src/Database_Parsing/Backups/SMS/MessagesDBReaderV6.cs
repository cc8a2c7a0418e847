/*
 * Reads the newer Messages schema over a pooled read-only SQLite connection that stays open for
 * the reader's lifetime. Handles and chats are deduplicated as they are read: handle rows with the
 * same address, and chat rows with the same set of participants, are folded into the first one
 * seen. Later queries use MergedRowIds so they cover every folded row. ReadChats loads only the
 * newest message of each chat, while full message lists and attachments are read per chat when
 * asked for. Every query holds a lock on the reader so that one command at a time uses the shared
 * connection.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    public class MessagesDBReaderV6 : IMessagesDBReader
    {
        public IESMSDatabase MessagesDB { get; private set; }

        public IEBackupFSI BackupRootFSI => MessagesDB.BackupRootFSI;

        private SQLiteConnection DBConnection { get; set; }
        
        public List<ChatV6> Chats { get; set; }

        private Dictionary<long, List<Handle>> ParticipantsByConversationID { get; set; }

        private DictionaryCache Cache { get; } = new DictionaryCache();

        public MessagesDBReaderV6(IESMSDatabase messagesDB, string dbPath)
        {
            MessagesDB = messagesDB;
            // Opened here and used by every query this reader runs.
            DBConnection = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(dbPath));
            DBConnection.Open();
        }

        public List<Handle> Handles
        {
            get
            {
                const string handlesKey = "iExplorer.Database_Parsing.Backups.SMS.MessagesDBReaderV6.Handles";
                // The handle table is read once; later calls return the cached list.
                if (Cache.Contains(handlesKey))
                {
                    return Cache.Retrieve<List<Handle>>(handlesKey);
                }

                var handlers = new List<Handle>();
                lock (this)
                {
                    using (var select = new SQLiteCommand("SELECT * FROM handle", DBConnection))
                    using (var reader = select.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var newHandle = new Handle(BackupRootFSI, reader.RowToDictionary());
                            // The match is an exact comparison of the raw Address strings, not of
                            // the normalized lookup key. It scans the list built so far for each
                            // row.
                            var existingNotMergedHandle = handlers.FirstOrDefault(h => h.Address == newHandle.Address);

                            if (existingNotMergedHandle != null)
                            {
                                existingNotMergedHandle.MergedHandles.Add(newHandle);
                            }
                            else
                            {
                                handlers.Add(newHandle);
                            }
                        }
                    }
                }
                Cache.Store(handlesKey, handlers);
                return handlers;
            }
        }

        public List<Chat> ReadChats()
        {
            // Reading Handles here fills the handle cache before any chat is built.
            var handles = Handles;
            
            var chats = new List<ChatV6>();
            lock (this)
            {
                using (var select = new SQLiteCommand("SELECT * FROM chat", DBConnection))
                using (var reader = select.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var newChat = new ChatV6(this, reader.RowToDictionary());
                        // A chat whose participant set equals an earlier chat's set is folded into
                        // that earlier chat rather than listed separately.
                        var existingChat = chats.FirstOrDefault(x => x.PeopleOrHandles.SetEquals(newChat.PeopleOrHandles));
                        if (existingChat != null)
                        {
                            existingChat.MergedChats.Add(newChat);
                        }
                        else
                        {
                            chats.Add(newChat);
                        }
                    }
                }
            }

            loadMostRecentMessages(chats);

            // Chats for which no newest message was found are dropped, and the rest are sorted
            // newest first.
            return chats.Where(x => x.NewestMessage != null).OrderByDescending(x => x.NewestMessage.LocalDateTime).ToList().Cast<Chat>().ToList();
        }

        public void loadMostRecentMessages(List<ChatV6> chats)
        {
            // The innermost query takes the highest message ROWID per chat_id from
            // chat_message_join. Joining that back to message and chat gives one row per chat with
            // both chats' and message's columns. The aliases give unambiguous ids, because c.* and
            // m.* repeat names such as ROWID and guid.
            var cmd = @"SELECT c.ROWID chat_id, c.guid chat_guid, c.*, m.ROWID message_id, m.guid message_guid, m.*
          FROM chat c
          INNER JOIN chat_message_join cxm ON c.ROWID = cxm.chat_id
          INNER JOIN (SELECT * FROM message ma
                      INNER JOIN (SELECT max(ROWID) last_id FROM message mb
                                  INNER JOIN chat_message_join cxma ON mb.ROWID = cxma.message_id
                                  GROUP BY cxma.chat_id) mf
                      ON mf.last_id = ma.ROWID) m
          ON cxm.message_id = m.ROWID";

            lock (this)
            {
                using (var select = new SQLiteCommand(cmd, DBConnection))
                using (var reader = select.ExecuteReader())
                {
                    // Distinct collapses repeated column names into a single dictionary entry, so
                    // the aliased columns are the reliable way to read the ids.
                    var cols = Enumerable.Range(0, reader.FieldCount).Select(reader.GetName).ToList().Distinct();

                    while (reader.Read())
                    {
                        var dbRow = cols.ToDictionary(c => c, c => reader[c]);

                        // Matching on MergedRowIds lets a folded chat row's latest message update
                        // its representative chat.
                        var correspondingV6 = chats.Find(x => x.MergedRowIds.Contains((long)dbRow["chat_id"]));

                        if (correspondingV6 != null)
                        {
                            var newMessage = new MessageV6(correspondingV6, dbRow);
                            // The new message replaces the current one when there is none yet (the
                            // null case compares as 0) or when the current one is not later. Among
                            // folded chats, the latest date therefore wins.
                            if ((correspondingV6.NewestMessage?.LocalDateTime.CompareTo(newMessage.LocalDateTime) ?? 0) <= 0)
                            {
                                correspondingV6.NewestMessage = newMessage;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Reads only the given chat row and does not expand merged rows.
        /// </summary>
        public List<long> HandleIdsForChatId(long chatId)
        {
            var cmd = $@"SELECT handle_id FROM chat_handle_join WHERE chat_id = {chatId}";
            var toReturn = new List<long>();

            lock (this)
            {
                using (var select = new SQLiteCommand(cmd, DBConnection))
                using (var reader = select.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        toReturn.Add((long)reader["handle_id"]);
                    }
                }
            }
            return toReturn;
        }

        public List<MessageV6> MessagesForChat(ChatV6 chat)
        {
            // Each chat, keyed by its RowId, gets its own cached message list.
            var key = string.Format("iExplorer.Database_Parsing.Backups.SMS.MessagesDBReaderV6.MessagesForChat_{0}", chat.RowId);

            if (Cache.Contains(key))
            {
                return Cache.Retrieve<List<MessageV6>>(key);
            }

            var toReturn = new List<MessageV6>();
            // For a chat with a merged row 3 and its own row 7, the filter is "IN (3,7)". Ordering
            // by ROWID interleaves messages from the folded chats.
            var cmd = "SELECT m.* FROM message m INNER JOIN chat_message_join cmj ON m.ROWID = cmj.message_id WHERE cmj.chat_id IN (" + chat.MergedRowIds.Join(",") + ") ORDER BY m.ROWID";

            lock (this)
            {
                using (var select = new SQLiteCommand(cmd, DBConnection))
                using (var reader = select.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        toReturn.Add(new MessageV6(chat, reader.RowToDictionary()));
                    }
                }
            }

            Cache.Store(key, toReturn);

            return toReturn;
        }

        public List<Attachment> AttachmentsForChat(ChatV6 chatV6)
        {
            var toReturn = new List<Attachment>();
            // Each row carries maj.message_id, which MessageV6.Attachments compares with the
            // message ID. The result is not cached, so each call queries again.
            var cmd = "SELECT a.*, maj.message_id FROM attachment a INNER JOIN message_attachment_join maj ON a.ROWID = maj.attachment_id INNER JOIN message m ON m.ROWID = maj.message_id INNER JOIN chat_message_join cmj ON m.ROWID = cmj.message_id WHERE cmj.chat_id IN (" + chatV6.MergedRowIds.Join(",") + ")";

            lock (this)
            {
                using (var select = new SQLiteCommand(cmd, DBConnection))
                using (var reader = select.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        toReturn.Add(new Attachment(BackupRootFSI, reader.RowToDictionary()));
                    }
                }
            }
            return toReturn;
        }
    }
}
