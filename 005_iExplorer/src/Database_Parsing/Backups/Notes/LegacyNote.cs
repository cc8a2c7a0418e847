using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Imaging;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes
{
    // Represents a note from a pre-iOS 9 note database
    public class LegacyNote : Note
    {
        #region Properties

        // Hold on to an FSI representation of the backup so local copies of attachments can be made
        public IEBackupFSI BackupFSI { get; set; }

        // Represents any attachments contained within this note
        public virtual Dictionary<string, LegacyNoteAttachment> Attachments { get; set; }

        // The note's row of the notes database (the newer readers make notes from rows)
        public Dictionary<string, object> DBRow { get; }

        public LegacyNote()
        {
        }

        public LegacyNote(IEBackupFSI backupFSI, Dictionary<string, object> dbRow)
        {
            BackupFSI = backupFSI;
            DBRow = dbRow;
        }

        // The key of the note's body in note_bodies (note_id): the note's row id
        public virtual long BodyId => (long)DBRow["ROWID"];

        public override string Title
        {
            get => base.Title ?? DBRow?.ValueOrDefault("title") as string;
            set => base.Title = value;
        }

        public override DateTime DateCreated
        {
            get => DBRow?.ValueOrDefault("creation_date") != null ? SQLiteHelper.SqlDateFrom2001(DBRow["creation_date"]) : base.DateCreated;
            set => base.DateCreated = value;
        }

        public override DateTime DateModified
        {
            get => DBRow?.ValueOrDefault("modification_date") != null ? SQLiteHelper.SqlDateFrom2001(DBRow["modification_date"]) : base.DateModified;
            set => base.DateModified = value;
        }

        // The body is read from the note's reader the first time it is needed
        public override string Body
        {
            get => base.Body ?? (base.Body = (Parent?.DBReader as DB_Reader.LegacyDbReader)?.LoadNoteBody(this));
            set => base.Body = value;
        }

        #endregion

        // Builds the text representation of this note, given the password decyption object to use if needed
        public override string BuildNoteText(NoteDecryptor decryptor)
        {
            // Since pre iOS 9 notepad doesn't use encryption, it doesn't need the decryptor paremter
            string noteText = RemoveHTMLTags(Body);
            // Body holds HTML, and the decryptor is never used here.
            return noteText;
        }

        // Builds the FlowDocument representation of this note, given the decyption object to use if needed
        public override FlowDocument BuildNoteContent(NoteDecryptor decryptor)
        {
            Dictionary<FSILocator, string> attachmentPaths = LoadAttachments();

            FlowDocument flowDocument = new FlowDocument();
            flowDocument.FontFamily = new System.Windows.Media.FontFamily("Segoe UI, Arial");
            flowDocument.FontSize = 14;

            // Split up the note's body to add the image attachments

            // The <div><object>...</object></div> is a placeholder iOS uses to mark an embedded attachment.
            // The contentID goes in the data parameter and "application/x-apple-msg-attachment" is the type
            Regex attachmentRemover = new Regex("<div><object type=\"application/x-apple-msg-attachment\" data=\"cid:(.*?)\"></object></div>");

            // The capturing group makes Split keep each cid between the text pieces, so even
            // entries are HTML text and odd entries are content IDs. A body of "a", one
            // placeholder with cid X, then "b" gives ["a", "X", "b"]. Two placeholders in a row
            // leave an empty text entry between them.
            string[] noteEntires = attachmentRemover.Split(Body);
            for (int i = 0; i < noteEntires.Count(); i++)
            {
                // The array alternates between text and image attachment
                if (i % 2 == 0)
                {
                    // This element is text so strip the associated HTML tags
                    string text = RemoveHTMLTags(noteEntires[i]);
                    // Each text piece becomes one paragraph, with its line breaks kept as "\r\n"
                    // inside the Run.
                    Run run = new Run(text);
                    Paragraph paragraph = new Paragraph(run);
                    paragraph.Margin = new Thickness(0);

                    flowDocument.Blocks.Add(paragraph);
                }
                else
                {
                    // This element is an attachment, so look for its local path
                    Block container = PrepareAttachment(noteEntires[i], attachmentPaths);
                    if (container != null)
                    {
                        flowDocument.Blocks.Add(container);
                    }
                }
            }

            return flowDocument;
        }

        // The pre iOS 9 note body stores formatting as an HTML string.  This method strips out the HTML to produce a plaing text representation.
        private string RemoveHTMLTags(string text)
        {
            // Remove &nbsp; as it won't render correctly in the Run element
            text = text.Replace("&nbsp;", " ");

            // There are some custom rules used by the iPhone that don't use proper HTML syntax
            text = text.Replace("<div><br></div>", "\r\n");
            // This only runs after each whole "<div><br></div>" has become one line break, so an
            // empty div is not counted twice.
            text = text.Replace("<br>", "\r\n");
            text = text.Replace("<div>", "\r\n");

            Regex paragraphRemover = new Regex("<p[^>]+>");
            // The pattern needs at least one character after "p", so it catches p tags with
            // attributes. A bare "<p>" gets no line break and is removed with the other tags.
            text = paragraphRemover.Replace(text, "\r\n");

            // Replace the <X...> end tags with nothing to strip markup out of the text
            Regex simpleMarkupRemover = new Regex("<[^>]+>");
            // Every remaining tag is removed, closing tags included. &nbsp; is the only entity
            // converted.
            return simpleMarkupRemover.Replace(text, string.Empty);
        }

        // Load any attachments ot the note, pre iOS 9.
        private Dictionary<FSILocator, string> LoadAttachments()
        {
            if (Attachments == null)
            {
                return new Dictionary<FSILocator, string>();
            }

            // Select is lazy, so Count and MakeLocalPathsForBackupItems each enumerate it.
            IEnumerable<FSILocator> attachmentLocators = Attachments.Values.Select((LegacyNoteAttachment a) => { return a.Locator; });
            if (attachmentLocators.Count() > 0)
            {
                // Make local copies of the attachment file and return the dictionary
                return BackupFSI.MakeLocalPathsForBackupItems(attachmentLocators);
            }
            return new Dictionary<FSILocator, string>();
        }

        // Place an image attachment into the note
        private BlockUIContainer PrepareAttachment(string attachmentUUID, Dictionary<FSILocator, string> attachmentPaths)
        {
            // A cid that is not in Attachments, or one without a local copy, adds nothing to the
            // document.
            if (!Attachments.ContainsKey(attachmentUUID))
            {
                return null;
            }

            LegacyNoteAttachment attachment = Attachments[attachmentUUID];
            FSILocator mediaLocator = attachment.Locator;
            if (mediaLocator == null || !attachmentPaths.ContainsKey(mediaLocator))
            {
                return null;
            }

            string attachmentFile = attachmentPaths[mediaLocator];

            // Add an image control for the note
            BlockUIContainer imageContainer = null;

            // Choose a file for the temporary copy
            string filename = System.IO.Path.Combine(IENotesDatabase.NotesTempFolder, Guid.NewGuid().ToString());

            // Need the orientation in order to render the image correctly
            bool isJPEG = (attachment.MimeType == "image/jpeg");
            // Only "image/jpeg" reads the EXIF orientation; other types are shown unrotated.
            MPUtilities.ImageOrientation orientation = isJPEG ? MPUtilities.ExtractOrientationFromJPEG(attachmentFile) : MPUtilities.ImageOrientation.RotateNoneFlipNone;

            // Resize and rotate the source image to fit in the note document width
            System.Drawing.Bitmap image = MPUtilities.ResizeAndRotateImage(attachmentFile, Note.MaxImageSize, orientation);

            // Save the image to a temporary file, as the WPF Image only takes a path or a stream
            image.Save(filename, isJPEG ? System.Drawing.Imaging.ImageFormat.Jpeg : System.Drawing.Imaging.ImageFormat.Png);

            // Every attachment is shown as an image, from a temp file with no extension that was
            // saved as JPEG or PNG to match its MIME type.
            imageContainer = new BlockUIContainer(new System.Windows.Controls.Image()
            {
                Source = new BitmapImage(new Uri(filename))
            });

            return imageContainer;
        }
    }
}
