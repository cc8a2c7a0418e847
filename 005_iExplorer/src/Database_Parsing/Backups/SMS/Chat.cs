/*
 * Abstract base for one conversation, holding its message list, message parts and newest message.
 * Subclasses supply identity, participants and the backup root, and implement Populate, while
 * PopulateStatus reports loading state. The base turns those values into display data: counts,
 * oldest and newest dates, a preview of the newest text, attachment flags and sizes, per-day
 * markers, and export details. Setters announce every property derived from what they replace, and
 * a change to MessageParts also raises the static MessagePartsChanged event shared by all chats.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Humanizer;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Database_Parsing.Backups.SMS;
using iExplorer.PlistCS;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    public abstract class Chat : INotifyPropertyChanged
    {
        #region Conversation Properties

        /// <summary>
        /// Per-conversation cache exposed to subclasses; the base class itself does not use it.
        /// </summary>
        protected DictionaryCache Cache { get; } = new DictionaryCache();

        #endregion

        #region Contents for DataBinding

        private List<Message> _messages;
        /// <summary>
        /// Alias for Messages used as the child collection; the Messages setter announces it as
        /// well.
        /// </summary>
        public virtual List<Message> Children => Messages;
        public virtual List<Message> Messages
        {
            get { return _messages; }
            set
            {
                if (Equals(_messages, value)) return;
                _messages = value;
                OnPropertyChanged(nameof(Children));
                OnPropertyChanged(nameof(MessageCount));
                OnPropertyChanged(nameof(OldestMessage));
                OnPropertyChanged(nameof(OldestMessageDate));
                OnPropertyChanged(nameof(OldestMessageDay));
                OnPropertyChanged(nameof(HasVCardAttachment));
                OnPropertyChanged(nameof(HasImageAttachment));
                OnPropertyChanged(nameof(HasFileAttachment));
                OnPropertyChanged(nameof(Messages));
            }
        }

        /// <summary>
        /// Gives 0 while Messages is not yet set.
        /// </summary>
        public int MessageCount => Messages?.Count ?? 0;

        public abstract IEBackupFSI BackupRootFSI { get; }

        public abstract long RowId { get; }
        public abstract string Account { get; }

        public abstract string ParticipantsString { get; }

        public int AttachmentCount => Attachments?.Count ?? 0;

        #region Attachments and Message Parts
        
        private List<MessagePart> _messageParts;
        public virtual List<MessagePart> MessageParts
        {
            get { return _messageParts; }
            set
            {
                if (Equals(_messageParts, value)) return;
                _messageParts = value;
                // The static MessagePartsChanged event fires before this instance's own change
                // notification.
                OnMessagePartsChanged();
                OnPropertyChanged(nameof(MessageParts));
            }
        }

        public virtual List<Attachment> Attachments => throw new NotImplementedException();
        
        public abstract IEnumerable<Attachment> AttachmentsForView { get; }
        #endregion

        /// <summary>
        /// DateTime.MinValue stands for "no messages", so an empty chat comes first when chats are
        /// ordered by this date.
        /// </summary>
        public virtual DateTime OldestMessageDate => OldestMessage?.LocalDateTime ?? DateTime.MinValue;

        /// <summary>
        /// Takes .Value of the helper's result, so the helper must return a value for every date,
        /// including MinValue from an empty chat.
        /// </summary>
        public virtual DateTime OldestMessageDay => MPUtilities.BeginningOfDay(OldestMessageDate).Value;

        public virtual DateTime NewestMessageDate => NewestMessage?.LocalDateTime ?? DateTime.MinValue;

        public virtual DateTime NewestMessageDay => MPUtilities.BeginningOfDay(NewestMessageDate).Value;

        /// <summary>
        /// Sums TotalBytes over Attachments; a null list gives 0.
        /// </summary>
        public long AttachmentSize => Attachments?.Sum(x => x.TotalBytes) ?? 0;

        public virtual string NewestMessageString
        {
            get
            {
                // Returns an empty string when there is no newest message or it has no text.
                if (string.IsNullOrEmpty(NewestMessage?.Text)) return "";

                // Text ending in a run of placeholder characters returns their count through
                // Humanizer, so three trailing placeholders give "3 Attachments". Otherwise the
                // last run of other characters is returned, so "Hi", a placeholder and "there"
                // give "there".
                Match match = Regex.Match(NewestMessage.Text, "￼+$");
                if (match.Success)
                {
                    // This is an attachment with no text attached
                    return "Attachment".ToQuantity(match.Value.Length);
                }
                else
                {
                    // contains text, but it may also have attachments
                    return Regex.Match(NewestMessage.Text, "[^￼]+$").Value;
                }
            }
        }


        public abstract string SelfNumber { get; }

        public abstract List<string> ParticipantNames { get; }
        public abstract List<string> ParticipantExtendedNames { get; }

        private Message _newestMessage;
        /// <summary>
        /// Set independently of Messages, so it need not be the last list element; its setter
        /// refreshes the newest date, the newest day and the preview.
        /// </summary>
        public virtual Message NewestMessage
        {
            get { return _newestMessage; }
            set
            {
                if (Equals(_newestMessage, value)) return;
                _newestMessage = value;
                OnPropertyChanged(nameof(NewestMessageDate));
                OnPropertyChanged(nameof(NewestMessageDay));
                OnPropertyChanged(nameof(NewestMessageString));
                OnPropertyChanged(nameof(NewestMessage));
            }
        }

        /// <summary>
        /// Takes the first list element, which is the oldest only if Messages is kept in
        /// chronological order.
        /// </summary>
        public virtual Message OldestMessage => Messages?.FirstOrDefault();
        
        public virtual bool IsGroupChat => false;

        #endregion

        #region Derived Properties

        /// <summary>
        /// Each flag rescans all messages on every read and is true when some attachment passes
        /// that Attachment type test; all are false before Messages is set.
        /// </summary>
        public bool HasVCardAttachment => Messages?.Any(m => m.Attachments.Any(x => x.IsVCardType)) == true;
        public bool HasImageAttachment => Messages?.Any(m => m.Attachments.Any(x => x.IsImageType)) == true;
        public bool HasFileAttachment => Messages?.Any(m => m.Attachments.Any(x => x.IsFileType)) == true;

        #endregion

        #region Populate

        public abstract void Populate();

        private LoadingStatus _populateStatus;
        /// <summary>
        /// The setter also announces IsPopulating and IsLoaded, which are computed from this value.
        /// </summary>
        public LoadingStatus PopulateStatus
        {
            get => _populateStatus;
            set
            {
                if (_populateStatus == value) return;
                _populateStatus = value;
                OnPropertyChanged(nameof(IsPopulating));
                OnPropertyChanged(nameof(IsLoaded));
                OnPropertyChanged(nameof(PopulateStatus));
            }
        }

        public bool IsPopulating => PopulateStatus == LoadingStatus.Loading;
        public bool IsLoaded => PopulateStatus == LoadingStatus.Loaded;

        /// <summary>
        /// Groups messages by local calendar date and flags the first of each group; GroupBy keeps
        /// source order, so with sorted input that is the earliest. For example, messages at 09:00
        /// and 17:00 on one day and 08:00 the next flag the first and third. Flags are only set,
        /// never cleared.
        /// </summary>
        protected void MarkFirstMessageOfEachDay(IEnumerable<Message> messages)
        {
            // Assumes messages are sorted chronologically
            messages.Select(msg => new { msg, d = msg.LocalDateTime })
                .GroupBy(a => new { a.d.Year, a.d.Month, a.d.Day }, a => a.msg)
                .Select(dayGroups => dayGroups.First())
                .ForEach(x => { x.FirstOfDay = true; });
        }


        #endregion

        public override string ToString() => $"Conversation with {ParticipantsString}";

        public virtual bool IsVisibleWithFilter(string filter)
        {
            // Case-insensitive substring match on ParticipantsString; a null or empty filter shows
            // every chat.
            return String.IsNullOrEmpty(filter) || 
                   ParticipantsString.ToLower().Contains(filter.ToLower());
        }

        /// <summary>
        /// Static, so one handler sees part changes from every chat, with the changed chat as
        /// sender.
        /// </summary>
        public static event EventHandler MessagePartsChanged;

        public void OnMessagePartsChanged()
        {
            MessagePartsChanged?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// Label-value pairs describing the source device and backup for exports; each read builds
        /// a new list.
        /// </summary>
        public List<Tuple<string, string>> ExportDetails
        {
            get
            {
                var detailsList = new List<Tuple<string, string>>();

                // Extra details
                string phoneNumber = BackupRootFSI.Backup.PhoneNumber ??
                                     BackupRootFSI?.DeviceRootFSI?.DevicePhoneNumber;
                // The phone row appears only when the backup, or failing that the device root,
                // gives a non-empty number. The other rows are added even when their value is
                // null, for example a backup with no date.
                if (!String.IsNullOrEmpty(phoneNumber))
                    detailsList.Add(Tuple.Create("Device Phone Number", phoneNumber));
                detailsList.Add(Tuple.Create("Device Name", BackupRootFSI.Backup.DeviceName));
                detailsList.Add(Tuple.Create("Device ID", BackupRootFSI.Backup.DeviceID));
                detailsList.Add(Tuple.Create("Backup Date", BackupRootFSI.Backup.Date?.ToString("f")));
                detailsList.Add(Tuple.Create("Backup Directory", BackupRootFSI.Backup.Location));
                detailsList.Add(Tuple.Create("iOS", BackupRootFSI.Backup.IOSVersion.ToString()));
                detailsList.Add(Tuple.Create("Current Time Zone", TimeZoneInfo.Local.DisplayName));
                detailsList.Add(Tuple.Create("Created with", $"iExplorer v{App.Version}"));

                return detailsList;
            }
        }

        /// <summary>
        /// The base returns null; a subclass can override this to supply its handles.
        /// </summary>
        public virtual List<Handle> Handles => null;

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = this.PropertyChanged;

            // Same local-copy pattern as Attachment, so a concurrent unsubscribe cannot null the
            // delegate between check and call.
            handler?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
