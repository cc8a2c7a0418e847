using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes
{
    /// <summary>
    /// An audio recording attached to a note (com.apple.m4a-audio), stored as a media file of the
    /// notes app.
    /// </summary>
    public class AudioNoteAttachment : IOS9NoteAttachment
    {
        /// <summary>
        /// Where the recording was copied for playing; set when the note is shown.
        /// </summary>
        public string FilePath { get; set; }

        public override SourceType Source => MediaUUID != null ? SourceType.Media : SourceType.None;

        public override NoteAttachmentLocator Locator => MediaLocator(this);

        /// <summary>
        /// The media file of an attachment: /Media/&lt;media uuid&gt;/&lt;file name&gt; in the notes
        /// app's group domain; null without a media row.
        /// </summary>
        internal static NoteAttachmentLocator MediaLocator(IOS9NoteAttachment attachment)
            => attachment.Source != SourceType.Media ? null
                : new NoteAttachmentLocator("AppDomainGroup-group.com.apple.notes",
                    MPUtilities.CombineDevicePath(new[] { "/Media", attachment.MediaUUID, attachment.FileName }), attachment);
    }

    /// <summary>
    /// A video attached to a note (com.apple.quicktime-movie), stored as a media file of the notes app.
    /// </summary>
    public class VideoNoteAttachment : IOS9NoteAttachment
    {
        public override SourceType Source => MediaUUID != null ? SourceType.Media : SourceType.None;

        public override NoteAttachmentLocator Locator => AudioNoteAttachment.MediaLocator(this);
    }
}
