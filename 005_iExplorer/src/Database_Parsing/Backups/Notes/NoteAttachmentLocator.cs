namespace iExplorer.Database_Parsing.Backups.Notes
{
    /// <summary>
    /// Where an attachment of a note is stored in the backup (domain and path), with the
    /// attachment it belongs to.
    /// </summary>
    public class NoteAttachmentLocator : FSILocator
    {
        public NoteAttachmentLocator(string domain, string path, IOS9NoteAttachment attachment) : base(domain, path)
        {
            Attachment = attachment;
        }

        public IOS9NoteAttachment Attachment { get; }
    }
}
