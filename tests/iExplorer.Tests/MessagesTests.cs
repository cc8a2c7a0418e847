using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using iExplorer.Database_Parsing.Backups.SMS;
using Xunit;

namespace iExplorer.Tests
{
    /// <summary>
    /// The messages reader on a synthetic sms.db. Only its handle and chat joins run under Mono: reading
    /// the chat list asks the address book (through the backup item) and builds MessageV6, and every
    /// export goes through MessagePart or Attachment, none of which loads here.
    /// </summary>
    public class MessagesTests
    {
        // The iOS 6+ tables and columns the reader queries.
        const string IOS6 =
            "CREATE TABLE handle (ROWID INTEGER PRIMARY KEY, id TEXT, service TEXT);" +
            "CREATE TABLE chat (ROWID INTEGER PRIMARY KEY, guid TEXT, chat_identifier TEXT);" +
            "CREATE TABLE chat_handle_join (chat_id INTEGER, handle_id INTEGER);" +
            "CREATE TABLE message (ROWID INTEGER PRIMARY KEY, guid TEXT, text TEXT, handle_id INTEGER, service TEXT, account TEXT, date INTEGER, is_from_me INTEGER, error INTEGER);" +
            "CREATE TABLE chat_message_join (chat_id INTEGER, message_id INTEGER);" +
            "CREATE TABLE attachment (ROWID INTEGER PRIMARY KEY, guid TEXT, filename TEXT, mime_type TEXT, uti TEXT, total_bytes INTEGER, created_date INTEGER);" +
            "CREATE TABLE message_attachment_join (message_id INTEGER, attachment_id INTEGER);";

        const string Legacy = "CREATE TABLE message (ROWID INTEGER PRIMARY KEY, address TEXT, date INTEGER, text TEXT, flags INTEGER, group_id INTEGER);";

        static IMessagesDBReader Reader(string sql) => (IMessagesDBReader)typeof(IESMSDatabase)
            .GetMethod("GetDBReader", BindingFlags.Instance | BindingFlags.NonPublic)
            .Invoke(new IESMSDatabase(null), new object[] { SafariExportTests.Database("sms.db", sql) });

        static ChatV6 Chat(MessagesDBReaderV6 reader, long rowId) => new ChatV6(reader, new Dictionary<string, object> { ["ROWID"] = rowId });

        [Fact]
        public void LayoutPicksTheReader()
        {
            Assert.IsType<MessagesDBReaderV6>(Reader(IOS6));

            // Without a handle table (before iOS 6, or no tables at all) the legacy reader is chosen, and it refuses.
            foreach (var sql in new[] { Legacy, "" })
                Assert.Throws<NotSupportedException>(() => Reader(sql).ReadChats());
        }

        [Fact]
        public void HandlesOfOneAddressJoinAndChatsFindThemThroughEitherRow()
        {
            var reader = (MessagesDBReaderV6)Reader(IOS6 +
                "INSERT INTO handle VALUES (1, '+15551234567', 'iMessage'), (2, 'ann@example.org', 'iMessage'), (3, '+15551234567', 'SMS');" +
                "INSERT INTO chat VALUES (1, 'iMessage;-;+15551234567', '+15551234567'), (2, 'SMS;-;+15551234567', '+15551234567'), (3, 'chat1', 'chat1'), (4, 'empty', 'empty');" +
                "INSERT INTO chat_handle_join VALUES (1, 1), (2, 3), (3, 1), (3, 2);");

            // The SMS row of the same number joins the first row read; its id comes before the row's own.
            Assert.Equal(new[] { "+15551234567", "ann@example.org" }, reader.Handles.Select(h => h.Address));
            Assert.Equal(new long[] { 3, 1 }, reader.Handles[0].MergedRowIds);

            // A chat joined to either row has the one handle, and a message's handle_id of either row finds it.
            Assert.Same(reader.Handles[0], Chat(reader, 1).Handles.Single());
            Assert.Same(reader.Handles[0], Chat(reader, 2).Handles.Single());
            Assert.Same(reader.Handles[0], Chat(reader, 2).FindHandle(1));

            // Two people make a group chat; a chat without joined handles has none and is no group.
            Assert.Equal(new long[] { 1, 2 }, reader.HandleIdsForChatId(3));
            Assert.True(Chat(reader, 3).IsGroupChat);
            Assert.Empty(Chat(reader, 4).Handles);
            Assert.False(Chat(reader, 4).IsGroupChat);
        }
    }
}
