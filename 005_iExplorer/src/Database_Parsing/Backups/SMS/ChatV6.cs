/*
 * Wraps one chat row from the messages database and loads its related data through the reader that
 * produced it. Handles, handle IDs, attachments and the attachment summary are each loaded from
 * the reader on first access and then served from Cache by way of Cached. Populate loads the
 * messages once, tracked by PopulateStatus. MergedChats folds other chats' row IDs into
 * MergedRowIds, and raises change notices for both properties.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;
using System.Data;
using System.Runtime.Caching;
using System.Windows;
using System.Windows.Documents;
using Humanizer;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    public class ChatV6 : Chat
    {
        // Stored Properties
        public MessagesDBReaderV6 DBReader { get; }       // The DBReader that loaded this record
        private Dictionary<string, object> SqlData { get; }      // The raw sql data for this row

        /// <summary>
        /// Each handle is replaced by its Person when one is set, so handles that share a person
        /// count once.
        /// </summary>
        public HashSet<object> PeopleOrHandles => Cached(nameof(PeopleOrHandles), () =>
            new HashSet<object>(Handles.Select(x => (object)x.Person ?? x)));
        /// <summary>
        /// A handle belongs to this chat when any of its merged row IDs appears among the chat's
        /// handle IDs.
        /// </summary>
        public override List<Handle> Handles => Cached(nameof(Handles), () =>
            DBReader.Handles.FindAll(h => HandleIds.Intersect(h.MergedRowIds).Any()));
        public List<long> HandleIds => Cached(nameof(HandleIds), () =>
            DBReader.HandleIdsForChatId(RowId));
        public override List<Attachment> Attachments => Cached(nameof(Attachments), () =>
            DBReader.AttachmentsForChat(this));
        public override IEnumerable<Attachment> AttachmentsForView => Attachments.Where(a => !a.IsDynamicType);
        /// <summary>
        /// Gives the attachment count, then the humanized total byte size in parentheses; with no
        /// attachments the count and total are both 0.
        /// </summary>
        public string AttachmentCountAndSize => Cached(nameof(AttachmentCountAndSize), () =>
            $"{Attachments?.Count ?? 0} ({(Attachments?.Sum(x => x.TotalBytes) ?? 0L).Bytes().Humanize("#.#")})");

        // Values are cached under the full type name followed by the property name
        private T Cached<T>(string propertyName, Func<T> load)
        {
            // The key is built from the type name and the property name, so each property has its
            // own cache entry.
            var key = typeof(ChatV6).FullName + "." + propertyName;
            if (Cache.Contains(key)) return Cache.Retrieve<T>(key);

            var value = load();
            Cache.Store(key, value);
            return value;
        }

        public override long RowId => (long)SqlData.ValueOrDefault("ROWID");

        public List<long> MergedRowIds
        {
            get
            {
                var rowIds = new List<long> { RowId };
                // The chat's own row ID comes first: RowId 5 with merged chats 8 and 9 gives [5,
                // 8, 9].
                if (MergedChats != null) rowIds.AddRange(MergedChats?.Select(x => x.RowId));

                return rowIds;
            }
        }

        public List<ChatV6> MergedChats
        {
            get => _mergedChats;
            set
            {
                // Skips unchanged assignments; otherwise both properties are notified, because
                // MergedRowIds is derived from MergedChats.
                if (Equals(_mergedChats, value)) return;
                _mergedChats = value;
                OnPropertyChanged(nameof(MergedRowIds));
                OnPropertyChanged(nameof(MergedChats));
            }
        }
        
        /// <summary>
        /// If Handles is null, the lifted comparison is false, so the chat is not a group.
        /// </summary>
        public override bool IsGroupChat => Handles?.Count > 1;
        private List<ChatV6> _mergedChats = new List<ChatV6>();

        public ChatV6(MessagesDBReaderV6 dbReader, Dictionary<string, object> dbRow)
        {
            DBReader = dbReader;
            SqlData = dbRow;
        }

        public override IEBackupFSI BackupRootFSI => DBReader.MessagesDB.BackupRootFSI;
        public override string SelfNumber => "";
        public override List<string> ParticipantNames => Handles.Select(p => p.FullName).ToList();
        public override List<string> ParticipantExtendedNames => Handles.Select(p => p.NameAndHandle).ToList();
        /// <summary>
        /// First names Ann, Bob and Cy give "Ann, Bob &amp; Cy"; with a single handle, the first
        /// entry is null and that handle's full name is used.
        /// </summary>
        public override string ParticipantsString => new List<string>{ Handles.Count > 1 ? Handles.Take(Handles.Count - 1).Select(p => p.FirstName).Join(", ") : null, Handles.Count > 1 ? Handles.LastOrDefault()?.FirstName : Handles.LastOrDefault()?.FullName}.Compact().Join(" & ");
        public Handle FindHandle(long handleId) => Handles.Find(h => h.MergedRowIds.Contains(handleId));

        // Populates rest of data
        public override void Populate()
        {
            // Only a chat still in Waiting loads, so later calls do nothing.
            if (PopulateStatus != LoadingStatus.Waiting) return;
            PopulateStatus = LoadingStatus.Loading;

            // Load Messages
            var messagesV6 = DBReader.MessagesForChat(this);
            Messages = messagesV6.Cast<Message>().ToList();
            // The last message from the reader's list is treated as the newest.
            NewestMessage = Messages.LastOrDefault();
            MessageParts = Messages.SelectMany(x => x.MessageParts).ToList();
            MarkFirstMessageOfEachDay(Messages);

            PopulateStatus = LoadingStatus.Loaded;
        }

        public override string Account => null;
    }
}
