/*
 * Abstract message: sender, text, timestamp, attachments, tapback and digital-touch data are left
 * to subclasses. The base derives a few values from them: formatted date strings, a sticker flag,
 * the first attachment and a text filter. It also carries FirstOfDay, which Chat sets when it
 * marks day boundaries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Documents;
using System.Windows.Media;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    public abstract class Message
    {
        #region Derived Properties

        /// <summary>
        /// "g" is the current culture's short date plus short time pattern, recomputed from
        /// LocalDateTime on every read.
        /// </summary>
        public string DateString => LocalDateTime.ToString("g");

        /// <summary>
        /// Joins the current culture's long date and long time with a space.
        /// </summary>
        public string DateTimeString => LocalDateTime.ToLongDateString() + " " + LocalDateTime.ToLongTimeString();

        // For Tapbacks
        public virtual List<Message> AssociatedMessages { get; set; } = null;
        
        /// <summary>
        /// Chat.MarkFirstMessageOfEachDay sets this to true for the earliest message of each local
        /// day; it defaults to false.
        /// </summary>
        public bool FirstOfDay { get; set; }

        #region GUI Properties

        // For Tapbacks
        public virtual string TapbackContentPath => null;
        public virtual SolidColorBrush TapbackContentFill => null;
        public virtual SolidColorBrush TapbackBackgroundFill => null;
        
        #endregion

        #region Attachments

        public virtual List<Attachment> Attachments => throw new NotImplementedException();
        
        #endregion

        #endregion
        
        
        

        #region Metadata

        public abstract DictionaryCache Cache { get; }
        public abstract Chat Parent { get; }

        #endregion

        #region Message Properties

        public abstract bool IsIMessage { get; }

        public abstract bool IsFromMe { get; }

        public abstract bool NotDelivered { get; }

        public abstract string GUID { get; }

        public abstract string AssociatedMessageGUID { get; }

        public abstract Int64? AssociatedMessageType { get; }
        
        public abstract Range AssociatedMessageRange { get; }

        public abstract String BalloonBundleID { get; }
        
        public abstract byte[] Payload { get; }

        public abstract DateTime LocalDateTime { get; }

        public abstract string Text { get; }

        public abstract long HandleID { get; }

        public abstract string SenderName { get; }

        public abstract string SenderAddress { get; }

        public abstract string SenderFirstName { get; }

        public abstract ABPerson SenderPerson { get; }

        public abstract List<IEBackupPathFSI> AttachmentFSIs { get; }
        
        public abstract List<Attachment> AttachmentsForDisplay { get; }

        /// <summary>
        /// True when any attachment is a sticker; a null attachment list gives false.
        /// </summary>
        public virtual bool IsSticker => Attachments?.Any(x => x.IsSticker) ?? false;

        public abstract List<MessagePart> MessageParts { get; }

        // Tapback Properties

        public abstract bool IsTapback { get; }
        public abstract bool IsTapbackRemoval { get; }
        public abstract TapbackKind TapbackType { get; }

        // Digital Touch Message Properties

        public abstract bool IsDigitalTouchMessage { get; }

        #endregion

        #region Virtual Properties
        
        /// <summary>
        /// A getter-only virtual auto-property, so it is null unless a subclass overrides it.
        /// </summary>
        public virtual string ToolTipMessage { get; }

        /// <summary>
        /// Gives null when Attachments is null or empty.
        /// </summary>
        public virtual Attachment FirstAttachment => Attachments?.FirstOrDefault();

        #endregion

        /// <summary>
        /// Case-insensitive substring test on Text. An empty filter matches every message, while a
        /// non-empty one needs Text to be non-null.
        /// </summary>
        public virtual bool IsVisibleWithFilter(string filter)
        {
            return String.IsNullOrEmpty(filter) || 
                   Text.ToLower().Contains(filter.ToLower());
        }

        public abstract bool IsURLMessage { get; }

    }
}
