/*
 * Represents one row of the message table, bound to the ChatV6 it was read for. Most properties
 * read columns straight from the row dictionary. Sender details come from the chat's handle for
 * received messages and from the account or the backup owner's contact for sent ones. MessageParts
 * splits the text at placeholder characters and pairs them in order with the chat's attachments
 * for this message id, caching the result per message. Tapback properties classify the associated
 * message type.
 */
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Main_Window.Special_Views.SMS;
using iExplorer.PlistCS;
using iExplorer.Utilities;
using PhoneNumbers;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Media;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    public class MessageV6 : Message
    {
        #region Init

        private ChatV6 ParentV6 { get; set; }

        private Dictionary<string, object> SqlData { get; set; }

        public MessageV6(ChatV6 parent, Dictionary<string, object> dbRow)
        {
            ParentV6 = parent;
            SqlData = dbRow;
        }

        #endregion


        #region Overridden Properties
        
        public override DictionaryCache Cache { get; } = new DictionaryCache();
        
        public long ID => (long)SqlData.ValueOrDefault("ROWID");
        
        public override Chat Parent => ParentV6;
        
        /// <summary>
        /// Throws when the row has no service column; only the exact value "iMessage" counts.
        /// </summary>
        public override bool IsIMessage => SqlData["service"].ToString() == "iMessage";

        /// <summary>
        /// A missing or unreadable flag is treated as received.
        /// </summary>
        public override bool IsFromMe => SqlData["is_from_me"].SqlBool() ?? false;

        public long ErrorCode => (long)SqlData.ValueOrDefault("error");

        /// <summary>
        /// Only outgoing messages with a positive error code count as undelivered; errors on
        /// received messages are ignored.
        /// </summary>
        public override bool NotDelivered => ErrorCode > 0 && IsFromMe;

        public override string GUID => SqlData.ValueOrDefault("guid") as string;

        public override string AssociatedMessageGUID
        {
            get
            {
                var guid = SqlData.ValueOrDefault("associated_message_guid") as string;
                return guid == null ? null : Ext.Right(guid, 36);
            }
        }

        public override long? AssociatedMessageType => (long?)SqlData.ValueOrDefault("associated_message_type");

        /// <summary>
        /// Negative stored values clamp to zero, so -1 becomes 0; the range length below does the
        /// same.
        /// </summary>
        public long AssociatedMessageRangeLocation => Math.Max((long)SqlData.ValueOrDefault("associated_message_range_location"), 0);

        public long AssociatedMessageRangeLength => Math.Max((long)SqlData.ValueOrDefault("associated_message_range_length"), 0);

        public override Range AssociatedMessageRange => new Range(AssociatedMessageRangeLocation, AssociatedMessageRangeLength);

        /// <summary>
        /// A non-byte-array value such as DBNull gives null; the plist is parsed again on every
        /// read.
        /// </summary>
        public Dictionary<string, object> MessageSummaryInfo => SqlData.ValueOrDefault("message_summary_info") is byte[] summaryData ? Plist.readPlist(summaryData) as Dictionary<string, object> : null;

        /// <summary>
        /// Filters the inherited AssociatedMessages down to those that are tapbacks.
        /// </summary>
        public List<Message> TabBackMessages => AssociatedMessages.Where(x => x.IsTapback).ToList();

        public override string BalloonBundleID => SqlData.ValueOrDefault("balloon_bundle_id")?.ToString();

        public override byte[] Payload => SqlData["payload_data"] as byte[];

        /// <summary>
        /// A DBNull text becomes an empty string, which SplitMessageIntoParts treats as having no
        /// text.
        /// </summary>
        public override string Text => SqlData["text"].ToString();

        /// <summary>
        /// When the message was sent, as a local time (the date column counts seconds, or on newer
        /// systems nanoseconds, since 2001).
        /// </summary>
        public override DateTime LocalDateTime => MPUtilities.GetSqlDate2001("date", SqlData) ?? DateTime.MinValue;

        /// <summary>
        /// The message split into its text and attachment balloons, made once.
        /// </summary>
        public override List<MessagePart> MessageParts
        {
            get
            {
                const string cacheKey = "iExplorer.Database_Parsing.Backups.SMS.MessageV6.MessageParts";
                // Parts are built on the first read and reused for the life of this message
                // object.
                if (Cache.Contains(cacheKey))
                    return Cache.Retrieve<List<MessagePart>>(cacheKey);
                var parts = SplitMessageIntoParts();
                Cache.Store(cacheKey, parts);
                return parts;
            }
        }

        private string Account
        {
            get
            {
                var fromField = SqlData["account"].ToString();
                // A value longer than two characters loses its first two: for example, a
                // 5-character value yields its last 3. Shorter or empty values fall back to the
                // chat's account.
                if (fromField.Length > 2)
                {
                    return fromField.Substring(2);
                }
                return Parent.Account;
            }
        }

        private string FormattedAccount => Account?.PrettifyPhoneNumber();

        private ABPerson AccountPerson => Parent.BackupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithAddress(Account);

        /// <summary>
        /// For sent messages this is the contact matching the account, or else the backup owner's
        /// own contact; OwnName and OwnFirstName fall back to "Me".
        /// </summary>
        private ABPerson OwnPerson => AccountPerson ?? Parent.BackupRootFSI.MePerson;

        private string OwnName => OwnPerson?.DisplayName ?? "Me";

        private string OwnFirstName => OwnPerson?.First ?? "Me";

        public override long HandleID => (long)SqlData["handle_id"];

        /// <summary>
        /// Looked up through the chat on every read, with no caching here.
        /// </summary>
        private Handle Sender => ParentV6.FindHandle(HandleID);

        /// <summary>
        /// Received messages name the sender handle, or "[Unknown Contact]" when handle_id matches
        /// no handle; sent messages use the owner's name.
        /// </summary>
        public override string SenderName => !IsFromMe ? Sender?.FullName ?? "[Unknown Contact]" : OwnName;

        /// <summary>
        /// The "[Number Unknown]" fallback applies to both the received and the sent branch.
        /// </summary>
        public override string SenderAddress => (!IsFromMe ? Sender?.FormattedAddress : FormattedAccount) ?? "[Number Unknown]";

        public override string SenderFirstName => !IsFromMe ? Sender?.FirstName ?? "[Unknown Contact]" : OwnFirstName;

        public override ABPerson SenderPerson => !IsFromMe ? Sender?.Person : OwnPerson;

        /// <summary>
        /// The chat's attachments that belong to this message.
        /// </summary>
        public override List<Attachment> Attachments => ParentV6.Attachments?.FindAll(a => a.MessageId == ID);

        public override List<IEBackupPathFSI> AttachmentFSIs => Attachments?.Select(a => a.FSI)?.ToList().Compact().ToList();

        /// <summary>
        /// Keeps, in their original order, the attachments whose filename extension is an image
        /// type; returns an empty list, not null, when there are no attachments.
        /// </summary>
        public override List<Attachment> AttachmentsForDisplay
        {
            get
            {
                var toDisplay = new List<Attachment>();
                if (Attachments == null)
                {
                    return toDisplay;
                }

                foreach (var at in Attachments)
                {
                    if (MPUtilities.IsImageTypeExtension(Path.GetExtension(at.Filename)))
                    {
                        toDisplay.Add(at);
                    }
                }
                return toDisplay;
            }
        }

        /// <summary>
        /// Builds parts in text order with character ranges. For example, Text "Hi", placeholder,
        /// "there", placeholder with attachments A and B gives pieces "Hi", "there" and "". The
        /// parts are then "Hi" (0,2), A (2,1), "there" (3,5) and B (8,1), and the trailing empty
        /// piece adds no text part. Once the placeholders outnumber the attachments, the text of
        /// the later pieces is concatenated into one final text part and the extra placeholders are
        /// dropped.
        /// </summary>
        private List<MessagePart> SplitMessageIntoParts()
        {
            // This message belongs to an outer message (tapback). Don't display it separately.
            if (AssociatedMessageGUID != null)
            {
                return new List<MessagePart>();
            }

            // Empty our text balloon!
            if (!(Text?.Length > 0))
            {
                // Somewhat hacky backup plan to create a part from a Digital Touch otherwise-empty message,
                // so we can at least allow for the user to extract the file.
                if ((AttachmentFSIs?.Count ?? 0) == 0 && IsDigitalTouchMessage)
                {
                    // This part carries the raw payload so the Digital Touch data can still be
                    // extracted.
                    return new List<MessagePart>
                    {
                        new MessagePart(this, new Range(0, 0), Payload)
                    };
                }

                // No text since it's probably just an attachment.
                return (Attachments ?? new List<Attachment>()).Select(at => new MessagePart(this, new Range(0, 0), at)).ToList();
            }

            // Replace the dummy characters the store in place of attachments with their placeholders (image, URL link, etc.)
            var attachments = Attachments ?? new List<Attachment>();
            var parts = new List<MessagePart>();
            // Splits on the placeholder character; text without one gives a single piece.
            var pieces = Text.Split('￼');
            var currIndex = 0L;
            var firstPiece = pieces[0];

            // The first part in the message doesn't have an indicator (unless it is an attachment)
            if (!string.IsNullOrEmpty(firstPiece))
            {
                parts.Add(new MessagePart(this, new Range(currIndex, firstPiece.Length), firstPiece));
                currIndex += firstPiece.Length;
            }
            var i = 0;
            var currString = "";
            foreach (var piece in pieces.Skip(1))
            {
                // First check if we are already done with attachments if there are any left over text chunks.
                currString += piece;
                // Each placeholder consumes the next attachment in list order, so the order of
                // attachments must match the order of placeholders.
                if (attachments.Count > i)
                {
                    parts.Add(new MessagePart(this, new Range(currIndex, 1), attachments[i]));
                    currIndex += 1;
                    if (!string.IsNullOrEmpty(currString))
                    {
                        parts.Add(new MessagePart(this, new Range(currIndex, currString.Length), currString));
                        currIndex += currString.Length;
                    }

                    currString = "";
                    i++;
                }
            }

            if (!string.IsNullOrEmpty(currString))
            {
                parts.Add(new MessagePart(this, new Range(currIndex, currString.Length), currString));
            }

            // A single-part message gets both flags on the same part.
            var firstPart = parts.FirstOrDefault();
            if (firstPart != null)
            {
                firstPart.IsFirst = true;
            }

            var lastPart = parts.LastOrDefault();
            if (lastPart != null)
            {
                lastPart.IsLast = true;
            }
            return parts;
        }

        #endregion


        #region Tapbacks

        /// <summary>
        /// TapbackType below casts the associated type to TapbackKind only when this is true;
        /// otherwise it gives TapbackKind.None.
        /// </summary>
        public override bool IsTapback => AssociatedMessageType?.IsBetween(2000, 2005) ?? false;

        public override bool IsTapbackRemoval => AssociatedMessageType?.IsBetween(3000, 3005) ?? false;

        public override string TapbackContentPath => MessageTapbackContent.PathData(TapbackType);

        public override SolidColorBrush TapbackContentFill => MessageTapbackContent.Fill(TapbackType, IsFromMe);

        /// <summary>
        /// Blue background when sent by the owner, gray when received.
        /// </summary>
        public override SolidColorBrush TapbackBackgroundFill => new SolidColorBrush(IsFromMe ? MessagePart.BlueBubbleColor : MessagePart.GrayBubbleColor);

        public override TapbackKind TapbackType => IsTapback ? (TapbackKind)AssociatedMessageType.Value : TapbackKind.None;

        #endregion


        #region Digital Touch
        public override bool IsDigitalTouchMessage => BalloonBundleID == "com.apple.DigitalTouchBalloonProvider";

        public override bool IsURLMessage => BalloonBundleID == "com.apple.messages.URLBalloonProvider";


        #endregion


        #region Miscellaneous


        #region Conversion Utilities

        /// <summary>
        /// Lines are the text, the sender and the date string, joined with CRLF.
        /// </summary>
        public override string ToolTipMessage => new List<string> { Text ?? "", "From: " + SenderName, DateTimeString }.Compact().Join("\r\n");

        #endregion


        #endregion
    }
}
