using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using ProtoBuf;
using iExplorer.Notes;
using iExplorer.Database_Parsing.Backups.Notes.iOS_9_Note_Attachments;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes
{
    // Represents a note from a backup taken from an IOS 9 device
    class IOS9Note : Note
    {
        /// <summary>
        /// Values match the numbers stored in the formatting's textStyle, and None stands for
        /// missing or unspecified formatting. List styles start at 100, which IsListStyle relies
        /// on.
        /// </summary>
        private enum TextStyle
        {
            None = -1,
            Title = 0,
            Heading = 1,
            BulletedItem = 100,
            DashedItem = 101,
            NumberedItem = 102,
            CheckboxItem = 103
        }

        private struct FontAttributes
        {
            public int FontSize;
            public bool IsBold;
            public bool IsItalic;
            public bool IsUnderline;
        }

        /// <summary>
        /// Bit flags tested against fontAttributes: 1 for bold, 2 for italic.
        /// </summary>
        private const int FontAttributeBold = 1;
        private const int FontAttributeItalic = 2;

        // The size used for sketch attachments in the notes
        private static readonly Size SketchSize = new Size(1024, 768);

        #region Properties

        // The SQLite ID
        public int NoteID { get; set; }

        // The note's summary
        public string Summary { get; set; }

        // A blob of data representing the note
        public byte[] NoteData { get; set; }

        // A representation of the backup's FSI
        public IEBackupFSI BackupFSI { get; set; }

        // Represents any attachments contained within this note
        public Dictionary<string, IOS9NoteAttachment> Attachments { get; set; }

        // Is this note password protected
        public bool IsPasswordProtected { get; set; }

        // Values used for encryption/decryption
        public byte[] CryptoSalt { get; set; }
        public int CryptoIterations { get; set; }
        public byte[] CryptoInitVector { get; set; }
        public byte[] CryptoWrappedKey { get; set; }
        public byte[] CryptoTag { get; set; }

        // Overridden to return IsPasswordProtected
        public override bool IsEncrypted
        {
            get { return IsPasswordProtected; }
        }

        #endregion

        // Builds the text representation of this note, given the password decyption object to use if needed
        public override string BuildNoteText(NoteDecryptor decryptor)
        {
            // A note without data gives an empty string without decoding anything or using the
            // decryptor.
            if (NoteData == null)
            {
                return "";
            }

            // Decode the proto buffer object
            ProtoBufNote noteObject = DecodeNoteObject(decryptor);
            NoteDetails details = noteObject.content.details;

            // iOS contains a little floating box character that appears where attachments would be. Strip those out of the text.
            string noteText = details.text.Replace("\uFFFC", "");

            return noteText;
        }

        // Builds the FlowDocument representation of this note, given the decyption object to use if needed
        public override FlowDocument BuildNoteContent(NoteDecryptor decryptor)
        {
            if (NoteData == null)
            {
                return new FlowDocument();
            }

            // Decode the proto buffer object
            ProtoBufNote noteObject = DecodeNoteObject(decryptor);
            NoteDetails details = noteObject.content.details;

            // Split the note text into lines so they can be assigned formatting
            List<string> lines = new List<string>(details.text.Split(new char[] { '\n' }));

            // Load the attachments from the backup
            Dictionary<FSILocator, string> attachmentPaths = LoadAttachments(details.content, decryptor);

            // Formatting is assigned by segment which is a length of characters
            IEnumerator<ContentDetails> contentsEnumerator = details.content.GetEnumerator();
            contentsEnumerator.MoveNext();
            // With an empty content list MoveNext fails and Current is null. No line has a run to
            // format it, so an empty document is returned.
            if (contentsEnumerator.Current == null)
            {
                return new FlowDocument();
            }
            // Counts the characters the current run still has to format. One run can span several
            // lines.
            long segmentLengthRemaining = contentsEnumerator.Current.length;

            List ongoingOrderedList = null;

            FlowDocument noteDoc = new FlowDocument();
            noteDoc.FontFamily = new System.Windows.Media.FontFamily("Segoe UI, Arial");

            // Set up an entry for each line
            for (int i = 0; i < lines.Count; i++)
            {
                string text = lines[i];

                // The last line has no newline after it; an empty last line ends the note
                if (i == lines.Count - 1)
                {
                    // Splitting on '\n' gives one more entry than there are newlines, so text
                    // ending in a newline leaves an empty last entry, which is dropped here.
                    if (text == null || text == string.Empty)
                    {
                        break;
                    }
                }
                else
                {
                    // The newline was split off when the notes' text was split.  Add a placeholder character back in now so the range is correct for parsing through the formatting
                    text += "\x200B";
                }

                // Formatting may be consistent across the line, but it may also stop in the middle of the line.
                // Therefore, build up a collection of text segments and formatting details
                List<Tuple<string, ContentDetails>> lineSegments = new List<Tuple<string,ContentDetails>>();

                // Every line but the last gets one zero-width space in place of its newline, so
                // line lengths add up to the full text and stay in step with the run lengths. For
                // "ab\ncd" with runs of 3 and 2, "ab" plus the space uses the whole first run and
                // "cd" uses the second. The run lengths are expected to cover every character.
                while (text.Length > 0)
                {
                    // A segment ends at whichever comes first: the end of the current run or the
                    // end of the line. Whatever is left of the run carries over into the next
                    // line.
                    int substringLength = (int)Math.Min(segmentLengthRemaining, (long)text.Length);
                    string lineSubstring = text.Substring(0, substringLength);
                    text = text.Substring(substringLength);

                    lineSegments.Add(Tuple.Create(lineSubstring, contentsEnumerator.Current));

                    // Subtract off the substring length
                    segmentLengthRemaining -= substringLength;

                    // If a segment stopped in the middle of a line, then move on to the next formatting detail if the current one is exhausted
                    if (segmentLengthRemaining == 0)
                    {
                        // A run that ends exactly at a line end is advanced here too, so the next
                        // line starts on the following run.
                        if (contentsEnumerator.MoveNext())
                        {
                            segmentLengthRemaining = contentsEnumerator.Current.length;
                        }
                    }
                }

                // The loop above always adds at least one segment. Only this first one decides
                // whether the line is an attachment and which list or heading style it takes;
                // later segments only vary font attributes and links.
                string lineText = lineSegments[0].Item1;
                // An attachment line must both start with U+FFFC and have objectInfo on its first
                // run. With only one of the two, the line is shown as text.
                ContentDetails lineContent = lineSegments[0].Item2;

                //if this line is an attachment
                if (lineContent.objectInfo != null && lineText[0] == 0xFFFC)
                {
                    // An attachment closes any numbered list, so a numbered line after it restarts
                    // at 1.
                    ongoingOrderedList = null;

                    AddAttachmentToDocument(lineContent, attachmentPaths, noteDoc, decryptor);
                }
                else
                {
                    // Determine the formatting applied
                    TextStyle textStyle = GetTextStyle(lineContent.formatting);

                    if (IsOrderedList(textStyle))
                    {
                        // Consecutive numbered lines share one List, which is handed back and
                        // passed in again for the next line. Any other kind of line resets it to
                        // null.
                        ongoingOrderedList = AddToOrderedList(lineSegments, noteDoc, ongoingOrderedList);
                    }
                    else
                    {
                        ongoingOrderedList = null;
                        AddLineToDocument(lineSegments, noteDoc);
                    }
                }
            }

            return noteDoc;
        }

        // Decode the proto buffer data into a Notes.ProtoBufNote object
        private ProtoBufNote DecodeNoteObject(NoteDecryptor decryptor)
        {
            ProtoBufNote noteObject = null;
            
            byte[] noteData = NoteData;

            // If the note is protected, decrypt the data
            if (IsPasswordProtected)
            {
                // The decryptor is only used for protected notes. What it returns must itself be
                // the gzip stream decompressed below.
                noteData = decryptor.DecryptData(NoteData, CryptoSalt, CryptoIterations, CryptoWrappedKey, CryptoInitVector, CryptoTag);
            }

            // The note is protobuf encoded and uses gzip compression
            byte[] buffer = new byte[51200];
            
            // The 51200-byte buffer is only the copy chunk. The loop reads until GZipStream
            // returns 0, so larger notes still decode in full.
            using (MemoryStream blobStream = new MemoryStream(noteData))
            {
                using (GZipStream zipStream = new GZipStream(blobStream, CompressionMode.Decompress))
                {
                    using (MemoryStream decodedDataStream = new MemoryStream())
                    {
                        int bytesRead = 0;
                        while ((bytesRead = zipStream.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            decodedDataStream.Write(buffer, 0, bytesRead);
                        }
                        // Writing leaves the position at the end; without rewinding, Deserialize
                        // would start past the data.
                        decodedDataStream.Seek(0, SeekOrigin.Begin);

                        // Create the Notes.ProtoBufNote object from the buffer
                        noteObject = Serializer.Deserialize<ProtoBufNote>(decodedDataStream);
                    }
                }
            }

            return noteObject;
        }

        // Loads any attachments in the note
        private Dictionary<FSILocator, string> LoadAttachments(List<ContentDetails> contents, NoteDecryptor decryptor)
        {
            // Retrieve the FSI locators for the attachment MediaData objects, if any are present
            List<NoteAttachmentLocator> attachmentLocators = new List<NoteAttachmentLocator>();

            foreach (ContentDetails content in contents)
            {
                if (content.objectInfo != null)
                {
                    string uuid = content.objectInfo.uuid;
                    // Runs whose uuid is not in Attachments, or whose attachment has no Locator,
                    // are skipped. Attachments must be non-null once any run carries objectInfo.
                    if (Attachments.ContainsKey(uuid))
                    {
                        NoteAttachmentLocator locator = Attachments[uuid].Locator;
                        if (locator != null)
                        {
                            attachmentLocators.Add(locator);
                        }
                    }
                }
            }

            // With no attachment locators, BackupFSI is not touched at all.
            if (attachmentLocators.Count == 0)
            {
                return new Dictionary<FSILocator, string>();
            }

            // Make local representations of the MediaData assets
            return GetAttachmentLocalPaths(attachmentLocators, decryptor);
        }

        // Make local copy of backup file attachments
        private Dictionary<FSILocator, string> GetAttachmentLocalPaths(List<NoteAttachmentLocator> locators, NoteDecryptor decryptor)
        {
            Dictionary<FSILocator, string> locatorPaths = BackupFSI.MakeLocalPathsForBackupItems(locators);

            // Decrypt any password protected assets
            foreach (NoteAttachmentLocator locator in locators)
            {
                // Locators that got no local path are left out here and are later treated as
                // missing attachments.
                if (locatorPaths.ContainsKey(locator))
                {
                    string localPath = locatorPaths[locator];

                    IOS9NoteAttachment attachment = locator.Attachment;
                    if (attachment.IsPasswordProtected)
                    {
                        // Determine which encryption to use (FallbackImage uses preview whereas other types are media)
                        bool isMediaAttachmentType = locator.Attachment.Source == IOS9NoteAttachment.SourceType.Media;
                        
                        // The decrypted copy goes to a new temp file and replaces the dictionary
                        // entry, so every later lookup reads that file instead of the backup copy.
                        string tempPath = MPUtilities.GetTempFilePath();
                        // Media attachments are decrypted with MediaCrypto and its asset IV and
                        // tag. Every other source, fallback images included, uses PreviewCrypto.
                        if (isMediaAttachmentType)
                        {
                            decryptor.DecryptFile(localPath, tempPath, attachment.MediaCrypto.Salt, attachment.MediaCrypto.IterationCount, attachment.MediaCrypto.WrappedKey, attachment.MediaCrypto.AssetInitializationVector, attachment.MediaCrypto.AssetAuthTag);
                        }
                        else
                        {
                            decryptor.DecryptFile(localPath, tempPath, attachment.PreviewCrypto.Salt, attachment.PreviewCrypto.IterationCount, attachment.PreviewCrypto.WrappedKey, attachment.PreviewCrypto.InitializationVector, attachment.PreviewCrypto.AuthTag);
                        }

                        // Switch to using the decrypted local path
                        locatorPaths[locator] = tempPath;
                    }
                }
            }
            
            return locatorPaths;
        }

        // Adds an attachment to the document
        private void AddAttachmentToDocument(ContentDetails contentDetails, Dictionary<FSILocator, string> attachmentPaths, FlowDocument document, NoteDecryptor decryptor)
        {
            string uuid = contentDetails.objectInfo.uuid;
            // Unknown uuids are skipped, and an attachment of any type other than the four below
            // adds nothing to the document.
            if (!Attachments.ContainsKey(uuid))
            {
                // Shouldn't hit this, but handle it just in case
                HandleMissingAttachment();
                return;
            }

            IOS9NoteAttachment attachment = Attachments[uuid];

            //  note attachments are either images, shared urls, videos or audio recordings.
            // Convert and add them to the FlowDocument
            if (attachment is ImageNoteAttachment)
            {
                AddImageAttachmentToDocument(contentDetails, attachmentPaths, document);
            }
            else if (attachment is UrlNoteAttachment)
            {
                AddUrlAttachmentToDocument(contentDetails, attachmentPaths, document, decryptor);
            }
            else if (attachment is VideoNoteAttachment)
            {
                AddVideoAttachmentToDocument(contentDetails, attachmentPaths, document);
            }
            else if (attachment is AudioNoteAttachment)
            {
                AddAudioAttachmentToDocument(contentDetails, attachmentPaths, document);
            }
        }

        // Adds a video to a note
        private void AddVideoAttachmentToDocument(ContentDetails contentDetails, Dictionary<FSILocator, string> attachmentPaths, FlowDocument document)
        {
            string uuid = contentDetails.objectInfo.uuid;
            VideoNoteAttachment attachment = (VideoNoteAttachment)Attachments[uuid];
            FSILocator mediaLocator = attachment.Locator;
            if (mediaLocator == null || !attachmentPaths.ContainsKey(mediaLocator))
            {
                HandleMissingAttachment();
                return;
            }

            string attachmentFile = attachmentPaths[mediaLocator];

            Block element = null;

            // The player needs a file with a video extension ["mov" is one of the extensions supported by iOS Notes]
            // Since the extension is mssing from the local files, copy the file, renaming to append the file extension, and then use the copy
            string tempPath = Path.Combine(IENotesDatabase.NotesTempFolder, Guid.NewGuid().ToString());
            tempPath += ".mov";
            // The GUID name keeps copies from different attachments and repeated builds apart,
            // since File.Copy fails when the target already exists.
            File.Copy(attachmentFile, tempPath);
            // Pause keeps the video from playing when loaded, and scrubbing lets the paused
            // element show frames while seeking.
            element = new BlockUIContainer(new System.Windows.Controls.MediaElement()
            {
                ScrubbingEnabled = true,
                LoadedBehavior = System.Windows.Controls.MediaState.Pause,
                Source = new Uri(tempPath)
            });
            element.Margin = new Thickness(0, 10, 0, 5);

            document.Blocks.Add(element);
        }

        // Adds an image to a note
        private void AddImageAttachmentToDocument(ContentDetails contentDetails, Dictionary<FSILocator, string> attachmentPaths, FlowDocument document)
        {
            string uuid = contentDetails.objectInfo.uuid;
            ImageNoteAttachment attachment = (ImageNoteAttachment)Attachments[uuid];
            FSILocator mediaLocator = attachment.Locator;
            if (mediaLocator == null || !attachmentPaths.ContainsKey(mediaLocator))
            {
                HandleMissingAttachment();
                return;
            }

            string attachmentFile = attachmentPaths[mediaLocator];

            Block element = null;

            string tempPath = Path.Combine(IENotesDatabase.NotesTempFolder, Guid.NewGuid().ToString());

            // Sketches need to timmed to reveal only what the user drew
            bool isSketch = (attachment.TypeUTI == "com.apple.notes.sketch");

            // jpeg images need to be transformed based on their exif orientation value
            bool isJPEG = (attachment.TypeUTI == "public.jpeg");
            // JPEGs take their orientation from the EXIF data in the file itself; other types use
            // the orientation stored with the attachment.
            MPUtilities.ImageOrientation orientation = isJPEG ? MPUtilities.ExtractOrientationFromJPEG(attachmentFile) : attachment.Orientation;

            // Resize the image to fit in the note window, and rotate to match the correct orientation
            System.Drawing.Bitmap image = MPUtilities.ResizeAndRotateImage(attachmentFile, MaxImageSize, orientation);

            if (isSketch)
            {
                // Cropping runs on the already resized and rotated bitmap, passing CropRect, the
                // fixed 1024 by 768 SketchSize and the same orientation.
                image = MPUtilities.CropImage(image, attachment.CropRect, SketchSize, orientation);
            }

            // Save the image to a temporary file, as the WPF Image only takes a path or a stream
            System.Drawing.Imaging.ImageFormat format = isJPEG ? System.Drawing.Imaging.ImageFormat.Jpeg : System.Drawing.Imaging.ImageFormat.Png;
            // The temp file has no extension. JPEGs are saved as JPEG and every other type as PNG.
            image.Save(tempPath, format);

            // Width is the pixel width of the resized bitmap, capped at 400 device-independent
            // units by MaxWidth.
            element = new BlockUIContainer(new System.Windows.Controls.Image()
            {
                Source = new BitmapImage(new Uri(tempPath)),
                Width = image.Width,
                MaxWidth = 400
            });
            element.Margin = new Thickness(0, 10, 0, 5);

            document.Blocks.Add(element);
        }

        // Add a shared URL to the document.  This is iOS' way of adding hyperlinks and video links
        private void AddUrlAttachmentToDocument(ContentDetails contentDetails, Dictionary<FSILocator, string> attachmentPaths, FlowDocument document, NoteDecryptor decryptor)
        {
            string uuid = contentDetails.objectInfo.uuid;
            UrlNoteAttachment attachment = (UrlNoteAttachment)Attachments[uuid];

            // Decrypt any of the URL properties if needed, as they're stored within a plist
            if (attachment.IsPasswordProtected)
            {
                // Must run before Url is read below and before the control receives the
                // attachment, since those properties are only readable once decrypted.
                attachment.DecryptProperties(decryptor);
            }

            // Retrieve the thumbnail, if one is available
            string thumbnailFile = null;
            // The thumbnail is optional. Without a local file ThumbnailPath stays null and the
            // link is still added.
            FSILocator mediaLocator = attachment.Locator;
            if (mediaLocator != null && attachmentPaths.ContainsKey(mediaLocator))
            {
                thumbnailFile = attachmentPaths[mediaLocator];
            }

            // Add the attachment as a hyperlink within the document
            UrlNoteAttachmentControl attachmentControl = new UrlNoteAttachmentControl()
            {
                UrlAttachment = attachment,
                ThumbnailPath = thumbnailFile
            };

            InlineUIContainer attachmentContainer = new InlineUIContainer(attachmentControl);

            Hyperlink hyperlink = new Hyperlink(attachmentContainer);
            // Uri throws if Url is null or not an absolute URI, so Url must hold a full address.
            hyperlink.NavigateUri = new Uri(attachment.Url);
            // Clearing the underline and forcing black text keeps the link from restyling the
            // embedded control.
            hyperlink.TextDecorations = null;
            hyperlink.Foreground = Brushes.Black;

            Paragraph block = new Paragraph(hyperlink);

            document.Blocks.Add(block);
        }

        // Adds an audio recording to the document
        private void AddAudioAttachmentToDocument(ContentDetails contentDetails, Dictionary<FSILocator, string> attachmentPaths, FlowDocument document)
        {
            string uuid = contentDetails.objectInfo.uuid;
            AudioNoteAttachment attachment = (AudioNoteAttachment)Attachments[uuid];
            FSILocator mediaLocator = attachment.Locator;
            if (mediaLocator == null || !attachmentPaths.ContainsKey(mediaLocator))
            {
                HandleMissingAttachment();
                return;
            }

            // VLC won't play files that don't have the correct extension in the original filename, so save a copy with the correct extension
            string attachmentPath = attachmentPaths[mediaLocator];
            string tempFilePath = Path.Combine(IENotesDatabase.NotesTempFolder, Guid.NewGuid().ToString());
            // The extension comes from the attachment's path in the backup. If that path has none,
            // the copy has none either.
            tempFilePath += Path.GetExtension(mediaLocator.Path);
            File.Copy(attachmentPath, tempFilePath);
            // FilePath is overwritten on the shared attachment each time the note is built,
            // pointing at the newest copy.
            attachment.FilePath = tempFilePath;

            // Add a custom control that can handle audio playback
            AudioNoteAttachmentControl attachmentControl = new AudioNoteAttachmentControl();
            attachmentControl.AudioAttachment = attachment;

            InlineUIContainer attachmentContainer = new InlineUIContainer(attachmentControl);

            Paragraph attachmentControlParagraph = new Paragraph(attachmentContainer);

            document.Blocks.Add(attachmentControlParagraph);
        }

        // Called when an attachment can't be found; missing attachments are skipped
        private void HandleMissingAttachment()
        {
        }

        // Adds a line of text to an ordered list
        private List AddToOrderedList(List<Tuple<string, ContentDetails>> segments, FlowDocument document, List orderedList)
        {
            // A null list starts a new one. It is added to the document at the first numbered
            // line, so later items appear at that spot.
            if (orderedList == null)
            {
                orderedList = new List();
                orderedList.MarkerStyle = TextMarkerStyle.Decimal;
                // Decimal markers, with 30 units of left padding to make room for the numbers.
                orderedList.Padding = new Thickness(30, 0, 0, 0);

                document.Blocks.Add(orderedList);
            }

            List<Inline> elements = BuildFormattedInlines(segments);

            Paragraph listParagraph = new Paragraph();
            listParagraph.Inlines.AddRange(elements);
            ListItem item = new ListItem(listParagraph);

            orderedList.ListItems.Add(item);

            return orderedList;
        }
        
        // Adds text to the note
        private void AddLineToDocument(List<Tuple<string, ContentDetails>> segments, FlowDocument document)
        {
            // Create the formatted inlines for the line
            List<Inline> elements = BuildFormattedInlines(segments);

            // Retrieve the attributes for the first run in order to determine the type of text style applied for the formatting detail
            ContentDetails firstDetail = segments[0].Item2;
            // The first segment's style decides the marker for the whole line.
            TextStyle textStyle = GetTextStyle(firstDetail.formatting);

            // Lists need to be handled differently since bullet points don't work with lines wrapping around
            if (IsListStyle(textStyle))
            {
                Paragraph paragraph = new Paragraph();
                paragraph.Margin = new Thickness(0);
                paragraph.Inlines.AddRange(elements);

                // Construct the bullet point/dash/checkbox element
                Block bulletElement = null;
                // Numbered lines never reach here, since BuildNoteContent routes them to
                // AddToOrderedList first.
                switch (textStyle)
                {
                    case TextStyle.BulletedItem:
                        bulletElement = new Paragraph(new Run("•"));
                        break;
                    case TextStyle.DashedItem:
                        bulletElement = new Paragraph(new Run("-"));
                        break;
                    case TextStyle.CheckboxItem:
                        // checkboxInfo must be present on checkbox runs. A state of true draws the
                        // check mark.
                        bool isChecked = firstDetail.formatting.checkboxInfo.state;
                        bulletElement = CheckboxElement(isChecked);
                        break;
                    default:
                        break;
                }

                // Place the bullet in its own table column, so when the text item wraps around, it wraps around the paragraph containing the original text but not the bullet
                Table table = new Table();
                table.Margin = new Thickness(0);
                // A fixed 20-pixel first column holds the marker, and the second column takes the
                // rest of the width.
                table.Columns.Add(new TableColumn() { Width = new System.Windows.GridLength(20, System.Windows.GridUnitType.Pixel) });
                table.Columns.Add(new TableColumn());

                TableRow rowGroup = new TableRow();
                rowGroup.Cells.Add(new TableCell(bulletElement));
                rowGroup.Cells.Add(new TableCell(paragraph));

                TableRowGroup group = new TableRowGroup();
                group.Rows.Add(rowGroup);
                table.RowGroups.Add(group);

                document.Blocks.Add(table);
            }
            else
            {
                // Not a list element so just create the paragraph for the note
                Paragraph paragraph = new Paragraph();
                paragraph.Margin = new Thickness(0);
                paragraph.Padding = new Thickness(0);
                
                paragraph.Inlines.AddRange(elements);
                document.Blocks.Add(paragraph);
            }
        }

        // Represent a checkbox element for a checklist
        private BlockUIContainer CheckboxElement(bool isChecked)
        {
            // Draw an ellipse to represent an empty box
            Canvas controlCanvas = new Canvas();

            System.Windows.Shapes.Ellipse ellipse = new System.Windows.Shapes.Ellipse();
            ellipse.Width = 15;
            ellipse.Height = 15;
            ellipse.Stroke = Brushes.Black;
            Canvas.SetTop(ellipse, 2);
            controlCanvas.Children.Add(ellipse);

            // If the box is checked, add a check mark
            if (isChecked)
            {
                TextBlock check = new TextBlock(new Run("✓"));
                check.FontSize = 12;
                check.FontWeight = System.Windows.FontWeights.Bold;
                check.FontFamily = new System.Windows.Media.FontFamily("Arial");
                // The check mark is placed 3 units in from the left and top so it sits inside the
                // 15-unit circle.
                Canvas.SetLeft(check, 3);
                Canvas.SetTop(check, 3);
                controlCanvas.Children.Add(check);
            }

            return new BlockUIContainer(controlCanvas);
        }

        // For each TextSegment in a line, create either a Run (if there's no hyperlink), or contiguous Hyperlink (a series of strings with same hyperlink ref)
        private List<Inline> BuildFormattedInlines(List<Tuple<string, ContentDetails>> segments)
        {
            List<Inline> lineElements = new List<Inline>();
            
            // Aggregate Runs with the same hyperlink reference and add a single Hyperlink object
            List<Run> runsRefsToAggregatedHyperlink = new List<Run>();
            // Adjacent segments with the same link string share one Hyperlink; a plain segment or
            // a different link closes the group. Segments [A→x][B→x][C] give Hyperlink(A,B)
            // followed by Run C.
            string refToAggregatedHyperlink = null;
            
            foreach (Tuple<string, ContentDetails> textSegment in segments)
            {
                string segmentText = textSegment.Item1;
                ContentDetails segmentContents = textSegment.Item2;

                Run formattedRun = BuildFormattedRun(segmentText, segmentContents);

                // Check if this new segment matches a an aggregate or ends the current aggregate
                if (refToAggregatedHyperlink != null && segmentContents.hyperlink != refToAggregatedHyperlink)
                {
                    // New segment resets topics on aggregated topics, so add the entries to the paragraph
                    lineElements.Add(BuildHyperlink(runsRefsToAggregatedHyperlink, refToAggregatedHyperlink));
                    refToAggregatedHyperlink = null;
                    // BuildHyperlink copied the runs into the link's Inlines, so clearing this
                    // list for reuse leaves the added link intact.
                    runsRefsToAggregatedHyperlink.Clear();
                }

                if (!string.IsNullOrEmpty(segmentContents.hyperlink))
                {
                    // This segment has an associated hyperllink, so add it to the queue of segments under the same hyperlink
                    refToAggregatedHyperlink = segmentContents.hyperlink;

                    runsRefsToAggregatedHyperlink.Add(formattedRun);
                }
                else
                {
                    // This segment has no hyperllink
                    lineElements.Add(formattedRun);
                }
            }

            // Edge case for lines that end with a hyperlinked text
            if (refToAggregatedHyperlink != null)
            {
                // A group still open at the end of the line is only flushed here.
                lineElements.Add(BuildHyperlink(runsRefsToAggregatedHyperlink, refToAggregatedHyperlink));
            }

            return lineElements;
        }

        // Represent a collection of Runs that share the same hyperlink ref in a Hyperlink
        private Hyperlink BuildHyperlink(List<Run> content, string hyperlinkRef)
        {
            Hyperlink link = new Hyperlink();
            // Uri throws on a relative or malformed link, so every hyperlink string must be an
            // absolute URI.
            link.NavigateUri = new Uri(hyperlinkRef);
            link.Inlines.AddRange(content);
            return link;
        }

        // Builds a formatted run for a specific text element
        private Run BuildFormattedRun(string contentText, ContentDetails contentDetails)
        {
            FontAttributes fontAttributes = GetFontAttributes(contentDetails);
            
            Run run = new Run();
            run.FontSize = fontAttributes.FontSize;
            run.FontWeight = fontAttributes.IsBold ? System.Windows.FontWeights.Bold : System.Windows.FontWeights.Regular;
            run.FontStyle = fontAttributes.IsItalic ? System.Windows.FontStyles.Italic : System.Windows.FontStyles.Normal;
            if (fontAttributes.IsUnderline)
            {
                run.TextDecorations.Add(System.Windows.TextDecorations.Underline);
            }

            run.Text = contentText;

            return run;
        }

        // Extracts relevant font formatting attributes for a text segment
        private FontAttributes GetFontAttributes(ContentDetails contentDetails)
        {
            // Body text is 14, titles 18 and headings 16, both bold. Later steps can still change
            // boldness.
            FontAttributes attributes = new FontAttributes { FontSize = 14, IsBold = false, IsItalic = false, IsUnderline = false };

            TextStyle textStyle = GetTextStyle(contentDetails.formatting);
            switch (textStyle)
            {
                case TextStyle.Title:
                    attributes.FontSize = 18;
                    attributes.IsBold = true;
                    break;
                case TextStyle.Heading:
                    attributes.FontSize = 16;
                    attributes.IsBold = true;
                    break;
                default:
                    break;
            }

            // fontInfo carries formatting through the font's name
            if (contentDetails.fontInfo != null)
            {
                string fontName = contentDetails.fontInfo.fontName;
                
                // The name tests are case-sensitive and run in this order, so "regular" clears
                // bold and italic set by the style or by the name itself. A title whose font name
                // contains "regular" ends up size 18 and not bold unless the bold flag below is
                // set.
                if (fontName.Contains("bold")) { attributes.IsBold = true; }
                if (fontName.Contains("italic")) { attributes.IsItalic = true; }
                if (fontName.Contains("regular")) { attributes.IsBold = false; attributes.IsItalic = false; }
            }

            // General font formatting
            if ((contentDetails.fontAttributes & FontAttributeBold) != 0)
            {
                // The flags and underline are applied last, so they win over a "regular" font
                // name. A fontAttributes value of 3 gives bold italic.
                attributes.IsBold = true;
            }
            if ((contentDetails.fontAttributes & FontAttributeItalic) != 0)
            {
                attributes.IsItalic = true;
            }
            if (contentDetails.underline > 0)
            {
                attributes.IsUnderline = true;
            }

            return attributes;
        }

        // Returns the TextStyle enum of a specific note line, encapsulates null values to TextStyle.None.  Lines are displayed differently based on the formatting
        // iOS 9 Notes support lists, bulleted lists, checkbox lists, headers, and ordinary lines of text
        private TextStyle GetTextStyle(FormattingDetails formatting)
        {
            if (formatting == null) { return TextStyle.None; }
            if (!formatting.textStyleSpecified) { return TextStyle.None; }
            // The cast does not check the value, so any unlisted number comes through as is.
            return (TextStyle)formatting.textStyle;
        }

        // Used to filter body copy types from list copy types
        private bool IsListStyle(TextStyle textStyle)
        {
            // Every value of 100 or more counts as a list, including NumberedItem and unlisted
            // values. None, Title and Heading do not.
            return ((int)textStyle) >= ((int)TextStyle.BulletedItem);
        }

        // Used to filter bulleted types from ordered types
        private bool IsOrderedList(TextStyle textStyle)
        {
            return textStyle == TextStyle.NumberedItem;
        }
    }
}
