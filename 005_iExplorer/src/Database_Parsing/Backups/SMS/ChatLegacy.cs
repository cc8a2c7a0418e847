/*
 * Chat subclass that keeps its own storage for messages, message parts and the newest message,
 * with setters that announce only the property itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Database_Parsing.Backups.SMS;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    class ChatLegacy : Chat
    {
        #region Private Variables

        /// <summary>
        /// These fields are separate from Chat's private fields of the same names. The base's
        /// derived properties, such as MessageCount, still reach this list through the virtual
        /// Messages getter.
        /// </summary>
        private List<Message> _messages;
        private List<MessagePart> _messageParts;

        private Message _newestMessage;

        #endregion

        public override string Account => throw new NotImplementedException();

        public override DateTime OldestMessageDate => throw new NotImplementedException();

        public override DateTime NewestMessageDate => throw new NotImplementedException();

        public override string NewestMessageString => throw new NotImplementedException();
        public override string ParticipantsString => throw new NotImplementedException();
        public override List<string> ParticipantExtendedNames => throw new NotImplementedException();
        public override List<string> ParticipantNames => throw new NotImplementedException();
        public override string SelfNumber => throw new NotImplementedException();

        public override long RowId => throw new NotImplementedException();

        public override List<Message> Children => throw new NotImplementedException();

        public override IEBackupFSI BackupRootFSI => throw new NotImplementedException();

        public override void Populate()
        {
            throw new NotImplementedException();
        }

        #region Contents for DataBinding

        /// <summary>
        /// Unlike the base setter, this announces only Messages, so bindings to MessageCount,
        /// Children or the attachment flags are not told that the list changed.
        /// </summary>
        public override List<Message> Messages
        {
            get { return _messages; }
            set
            {
                if (Equals(_messages, value)) return;
                _messages = value;

                OnPropertyChanged(nameof(Messages));
            }
        }

        /// <summary>
        /// Does not call OnMessagePartsChanged, so setting parts here does not raise the static
        /// MessagePartsChanged event.
        /// </summary>
        public override List<MessagePart> MessageParts
        {
            get { return _messageParts; }
            set
            {
                if (Equals(_messageParts, value)) return;
                _messageParts = value;

                OnPropertyChanged(nameof(MessageParts));
            }
        }

        public override List<Attachment> Attachments => throw new NotImplementedException();

        /// <summary>
        /// Announces only NewestMessage; NewestMessageDate, NewestMessageDay and
        /// NewestMessageString are not refreshed.
        /// </summary>
        public override Message NewestMessage
        {
            get { return _newestMessage; }
            set
            {
                if (Equals(_newestMessage, value)) return;
                _newestMessage = value;

                OnPropertyChanged(nameof(NewestMessage));
            }
        }

        /// <summary>
        /// Same rule as the base: the first element, which is the oldest only when the list is
        /// chronological.
        /// </summary>
        public override Message OldestMessage => Messages?.FirstOrDefault();

        public override bool IsGroupChat => false;

        public override IEnumerable<Attachment> AttachmentsForView => throw new NotImplementedException();

        #endregion
    }
}
