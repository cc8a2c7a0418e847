/*
 * Turns one row of the newer notes table into display content. The note's compressed blob and its
 * attachment map are loaded through the parent's IOS9DbReader and kept in a per-instance cache.
 * Each render decrypts the blob when the row is password protected, gunzips it and deserializes it
 * as a protobuf note. BuildNoteText returns plain text, while BuildNoteContent walks the text line
 * by line against the list of style runs to build paragraphs, numbered lists, marker tables and
 * attachment blocks in a WPF FlowDocument. Attachments are resolved to cached backup files,
 * decrypted to temp files when protected, and copied into the notes temp folder before display.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using iExplorer.Database_Parsing.Backups.Notes.DB_Reader;
using iExplorer.Database_Parsing.Backups.Notes.iOS_9_Note_Attachments;
using iExplorer.Notes;
using iExplorer.Utilities;
using ProtoBuf;
using Image = System.Windows.Controls.Image;
using Orientation = iExplorer.Utilities.MPUtilities.ImageOrientation;
using FlowDocument = System.Windows.Documents.FlowDocument;
using ListItem = System.Windows.Documents.ListItem;
using Size = System.Windows.Size;
using Path = System.IO.Path;


namespace iExplorer.Database_Parsing.Backups.Notes.Notes
{
    public class IOS9Note : Note
    {
        /// <summary>
        /// Result of GetFontAttributes, consumed by BuildFormattedRun to set size, weight, style
        /// and underline on a Run.
        /// </summary>
        private struct FontAttributes
        {
            public int FontSize;
            public bool IsBold;
            public bool IsItalic;
            public bool IsUnderline;
        }

        private Dictionary<string, object> _dbRow;
        private IEBackupFSI _bkpFSI;
        /// <summary>
        /// Passed to MPUtilities.CropImage together with the attachment's CropRect when a sketch
        /// attachment is rendered.
        /// </summary>
        private static readonly Size SketchSize = new Size(1024, 768);

        /// <summary>
        /// The setter raises change notifications for every property derived from the row, so
        /// bindings refresh together. Assigning the same dictionary instance again raises nothing.
        /// </summary>
        private Dictionary<string, object> DBRow
        {
            get { return _dbRow; }
            set
            {
                if (Equals(_dbRow, value))
                {
                    return;
                }

                _dbRow = value;
                OnPropertyChanged(nameof(NoteID));
                OnPropertyChanged(nameof(Summary));
                OnPropertyChanged(nameof(Title));
                OnPropertyChanged(nameof(DateCreated));
                OnPropertyChanged(nameof(DateModified));
                OnPropertyChanged(nameof(NoteDataId));
                OnPropertyChanged(nameof(IsPasswordProtected));
                OnPropertyChanged(nameof(IsEncrypted));
                OnPropertyChanged(nameof(Crypto));
                OnPropertyChanged(nameof(DBRow));
            }
        }

        /// <summary>
        /// Used by GetAttachmentLocalPaths to turn attachment locators into paths of cached backup
        /// files.
        /// </summary>
        private IEBackupFSI BackupFSI
        {
            get { return _bkpFSI; }
            set
            {
                if (Equals(_bkpFSI, value))
                {
                    return;
                }

                _bkpFSI = value;
                OnPropertyChanged(nameof(BackupFSI));
            }
        }

        /// <summary>
        /// Holds the loaded note blob and attachment map under fixed string keys, so the reader is
        /// queried only on the first access of each.
        /// </summary>
        private DictionaryCache Cache { get; } = new DictionaryCache();
        /// <summary>
        /// Bit masks tested against ContentDetails.fontAttributes: a value of 3 sets both bold and
        /// italic, 2 sets italic only.
        /// </summary>
        private const int FontAttributeBold = 1 << 0;
        private const int FontAttributeItalic = 1 << 1;

        /// <summary>
        /// Both setters raise property-changed notifications as the fields are filled.
        /// </summary>
        public IOS9Note(IEBackupFSI backupFSI, Dictionary<string, object> dbRow)
        {
            BackupFSI = backupFSI;
            DBRow = dbRow;
        }

        /// <summary>
        /// All the long properties below unbox directly, so their columns must hold boxed longs.
        /// </summary>
        public long NoteID => (long) DBRow["Z_PK"];

        public string Summary => DBRow["ZSNIPPET"].ToString();

        public override string Title => DBRow["ZTITLE1"].ToString();

        public override DateTime DateCreated
            => SQLiteHelper.SqlDateFrom2001(DBRow["ZCREATIONDATE"]);

        public override DateTime DateModified
            => SQLiteHelper.SqlDateFrom2001(DBRow["ZMODIFICATIONDATE1"]);

        public long NoteDataId => (long) DBRow["ZNOTEDATA"];

        /// <summary>
        /// Raw note blob, possibly encrypted and always gzip-compressed as DecodeNoteObject
        /// expects. It is fetched from the reader once and then served from Cache.
        /// </summary>
        private byte[] NoteData
        {
            get
            {
                const string idEntry = "iExplorer.Database_Parsing.Backups.Notes.Notes.IOS9Note.NoteData";

                byte[] noteData;

                if (Cache.Contains(idEntry))
                {
                    noteData = Cache.Retrieve<byte[]>(idEntry);
                }
                else
                {
                    noteData = ((IOS9DbReader) Parent.DBReader).LoadNoteData(this);
                    Cache.Store(idEntry, noteData);
                }

                return noteData;
            }
        }

        /// <summary>
        /// Attachment objects keyed by the uuid found in each style run's objectInfo, loaded once
        /// and then served from Cache.
        /// </summary>
        private Dictionary<string, IOS9NoteAttachment> Attachments
        {
            get
            {
                const string idEntry = "iExplorer.Database_Parsing.Backups.Notes.Notes.IOS9Note.Attachments";

                Dictionary<string, IOS9NoteAttachment> attachments;

                if (Cache.Contains(idEntry))
                {
                    attachments = Cache.Retrieve<Dictionary<string, IOS9NoteAttachment>>(idEntry);
                }
                else
                {
                    attachments = ((IOS9DbReader) Parent.DBReader).LoadNoteAttachments(this);
                    Cache.Store(idEntry, attachments);
                }

                return attachments;
            }
        }

        /// <summary>
        /// A null column value becomes a null long?, which compares unequal to 1, so the note
        /// counts as unprotected.
        /// </summary>
        public bool IsPasswordProtected
            => (long?) DBRow.ValueOrDefault("ZISPASSWORDPROTECTED") == 1;

        /// <summary>
        /// Built afresh from the row on every access; DecodeNoteObject passes it to the decryptor.
        /// </summary>
        public NoteCrypto Crypto => NoteCrypto.CreateCrypto(DBRow);

        public override bool IsEncrypted => IsPasswordProtected;

        public override NoteDecryptor Decryptor => ((IOS9DbReader) Parent.DBReader).Decryptor;

        public override string BuildNoteText()
        {
            // U+FFFC marks where an attachment sits in the text, so it is removed to leave only
            // readable characters.
            return NoteData == null ? "" : DecodeNoteObject().content.details.text.Replace("\uFFFC", "");
        }

        public override FlowDocument BuildNoteContent()
        {
            // A note with no blob renders as an empty document.
            if (NoteData == null) return new FlowDocument();

            var noteDetails = DecodeNoteObject().content.details;
            var textLines = new List<string>(noteDetails.text.Split('\n'));
            // Every attachment is resolved, and decrypted if needed, before any block is built, so
            // the add methods only look up prepared paths.
            var attachmentsNeeded = LoadAttachments(noteDetails.content);

            // Style runs are consumed in order, each covering `length` characters of the full
            // text. A run may span several lines and a line may span several runs.
            var contentDescriptions = noteDetails.content.GetEnumerator();
            contentDescriptions.MoveNext();
            // With no style runs at all, there is nothing to pair text with, so an empty document
            // is returned.
            if (contentDescriptions.Current == null) return new FlowDocument();
            long currentStyleChunkLength = contentDescriptions.Current.length;

            // The numbered list currently being filled. Consecutive numbered lines share it; any
            // other kind of line sets it to null, so the next numbered line starts a new list.
            List list = null;
            var document = new FlowDocument();
            document.FontFamily = new FontFamily("Segoe UI, Arial");

            for (int textLineIndex = 0; textLineIndex < textLines.Count; textLineIndex++)
            {
                var textLine = textLines[textLineIndex];
                // Appending a zero-width space replaces the removed newline so character counts
                // stay in step with run lengths. For example, "Hi\nThere" with runs [3, 5]:
                // "Hi"+ZWSP takes all 3 characters of run one, then "There" takes all 5 of run
                // two.
                if (textLineIndex != textLines.Count - 1)
                {
                    textLine += '\u200B';
                }
                else if (textLine == String.Empty)
                {
                    break;
                }

                var segments = new List<Tuple<string, ContentDetails>>();
                while (textLine.Length > 0)
                {
                    // Cuts the line at the end of the current run. A 10-character line with 4
                    // characters left in the run yields a 4-character segment, and the rest
                    // continues with the next run.
                    int segmentLength = Math.Min((int) currentStyleChunkLength, textLine.Length);

                    string segment = textLine.Substring(0, segmentLength);
                    textLine = textLine.Substring(segmentLength);

                    segments.Add(Tuple.Create(segment, contentDescriptions.Current));

                    currentStyleChunkLength -= segmentLength;
                    // The enumerator advances only when the current run is used up, so a run's
                    // remainder carries into the next line.
                    if (currentStyleChunkLength == 0 && contentDescriptions.MoveNext())
                    {
                        currentStyleChunkLength = contentDescriptions.Current.length;
                    }
                }

                // The first segment's text and style decide how the whole line is rendered.
                string text = segments[0].Item1;
                ContentDetails style = segments[0].Item2;

                // A line is an attachment only when its first style run carries objectInfo and its
                // first character is the object replacement mark.
                if (style.objectInfo != null
                    && text[0] == '\uFFFC') // object replacement unicode
                {
                    // An attachment breaks any numbered list, so numbering restarts after it.
                    list = null;

                    AddAttachmentToDocument(style, attachmentsNeeded, document);
                }
                else
                {
                    var textStyle = GetTextStyle(style.formatting);
                    if (IsOrderedList(textStyle))
                    {
                        list = AddToOrderedList(segments, document, list);
                    }
                    else
                    {
                        list = null;
                        AddLineToDocument(segments, document);
                    }
                }
            }

            return document;
        }

        /// <summary>
        /// Runs on every call with no caching of the decoded object, so BuildNoteText and
        /// BuildNoteContent each decompress and deserialize again.
        /// </summary>
        private ProtoBufNote DecodeNoteObject()
        {
            ProtoBufNote noteContent = null;
            var noteData = IsPasswordProtected ?
                Decryptor.DecryptData(NoteData, Crypto) : NoteData;

            // Fixes only the chunk size of each read; output of any length is collected in
            // targetStream.
            var buffer = new byte[50 * 1024]; //don't go over a 50 kB buffer
            using (var sourceStream = new MemoryStream(noteData))
            using (var compressionStream = new GZipStream(sourceStream, CompressionMode.Decompress))
            using (var targetStream = new MemoryStream())
            {
                int count = 0;
                while ((count = compressionStream.Read(buffer, 0, buffer.Length)) > 0)
                {
                    targetStream.Write(buffer, 0, count);
                }

                // Writing leaves the position at the end, so the stream must be rewound or the
                // deserializer would read nothing.
                targetStream.Seek(0, SeekOrigin.Begin);
                noteContent = Serializer.Deserialize<ProtoBufNote>(targetStream);
            }

            return noteContent;
        }

        /// <summary>
        /// Collects the locators of attachments referenced by style runs. Runs without objectInfo,
        /// uuids missing from Attachments and attachments without a locator are skipped. When
        /// nothing remains, an empty map is returned without touching BackupFSI.
        /// </summary>
        private Dictionary<FSILocator, string> LoadAttachments(List<ContentDetails> contents)
        {
            var noteAttachments = new List<NoteAttachmentLocator>();
            foreach (var content in contents)
            {
                if (content.objectInfo == null)
                {
                    continue;
                }

                var attachmentUUID = content.objectInfo.uuid;

                if (!Attachments.ContainsKey(attachmentUUID))
                {
                    continue;
                }

                var noteAttachment = Attachments[attachmentUUID].Locator;
                if (noteAttachment == null)
                {
                    continue;
                }

                noteAttachments.Add(noteAttachment);
            }

            if (noteAttachments.Count == 0) return new Dictionary<FSILocator, string>();

            return GetAttachmentLocalPaths(noteAttachments);
        }

        /// <summary>
        /// Maps each locator to its cached backup file via BackupFSI. For a password-protected
        /// attachment with a cached file, the file is decrypted into a new temp file and that path
        /// replaces the cached one.
        /// </summary>
        private Dictionary<FSILocator, string> GetAttachmentLocalPaths(
            List<NoteAttachmentLocator> locators)
        {
            var attachmentLocalPaths = locators.ToDictionary(x => (FSILocator) x,
                                                             x => BackupFSI.GetCachedBackupFile(x));
            foreach (var locator in locators)
            {
                if (!attachmentLocalPaths.ContainsKey(locator))
                {
                    continue;
                }

                var cachedAttachment = attachmentLocalPaths[locator];
                var noteAttachment = locator.Attachment;
                if (noteAttachment.IsPasswordProtected && cachedAttachment != null)
                {
                    var tempFile = MPUtilities.GetTempFile(".tmp");
                    // The attachment's Source picks the key material and crypto kind: Media uses
                    // MediaCrypto as Asset, Preview uses PreviewCrypto as Regular, and None uses
                    // BaseCrypto as Fallback.
                    switch (locator.Attachment.Source)
                    {
                        case IOS9NoteAttachment.SourceType.Media:
                            Decryptor.DecryptFile(
                                cachedAttachment,
                                tempFile,
                                noteAttachment.MediaCrypto,
                                NoteDecryptor.CryptoKind.Asset);
                            break;
                        case IOS9NoteAttachment.SourceType.Preview:
                            Decryptor.DecryptFile(
                                cachedAttachment,
                                tempFile,
                                noteAttachment.PreviewCrypto,
                                NoteDecryptor.CryptoKind.Regular);
                            break;
                        case IOS9NoteAttachment.SourceType.None:
                            Decryptor.DecryptFile(
                                cachedAttachment,
                                tempFile,
                                noteAttachment.BaseCrypto,
                                NoteDecryptor.CryptoKind.Fallback);
                            break;
                    }

                    attachmentLocalPaths[locator] = tempFile;
                }
            }

            return attachmentLocalPaths;
        }

        /// <summary>
        /// Dispatches on the attachment's runtime type. An unknown uuid goes to
        /// HandleMissingAttachment, and a type matching none of the four cases adds no block.
        /// </summary>
        private void AddAttachmentToDocument(ContentDetails contentDetails,
                                             Dictionary<FSILocator, string> attachmentPaths,
                                             FlowDocument document)
        {
            if (!Attachments.ContainsKey(contentDetails.objectInfo.uuid))
            {
                HandleMissingAttachment();
                return;
            }

            var noteAttachment = Attachments[contentDetails.objectInfo.uuid];
            switch (noteAttachment)
            {
                case ImageNoteAttachment _:
                {
                    AddImageAttachmentToDocument(contentDetails, attachmentPaths, document);
                    break;
                }
                case UrlNoteAttachment _:
                {
                    AddUrlAttachmentToDocument(contentDetails, attachmentPaths, document);
                    break;
                }
                case VideoNoteAttachment _:
                {
                    AddVideoAttachmentToDocument(contentDetails, attachmentPaths, document);
                    break;
                }
                case AudioNoteAttachment _:
                {
                    AddAudioAttachmentToDocument(contentDetails, attachmentPaths, document);
                    break;
                }
            }
        }

        /// <summary>
        /// Requires a locator with a non-null resolved path. The file is copied under a fresh GUID
        /// name with a .mov extension, so repeated renders never overwrite each other's copies.
        /// </summary>
        private void AddVideoAttachmentToDocument(ContentDetails contentDetails,
                                                  Dictionary<FSILocator, string> attachmentPaths,
                                                  FlowDocument document)
        {
            var noteAttachment = (VideoNoteAttachment) Attachments[contentDetails.objectInfo.uuid];
            if (noteAttachment.Locator == null
                || !attachmentPaths.ContainsKey(noteAttachment.Locator))
            {
                HandleMissingAttachment();
                return;
            }

            //Copy video file to the notes temp directory
            var videoPath = attachmentPaths[noteAttachment.Locator];
            if (videoPath == null)
            {
                HandleMissingAttachment();
                return;
            }
            var destinationPath = Path.Combine(IENotesDatabase.NotesTempFolder, Guid.NewGuid().ToString() + ".mov");
            File.Copy(videoPath, destinationPath);

            // Pause as LoadedBehavior keeps the clip stopped when shown, and ScrubbingEnabled
            // renders frames while seeking.
            var mediaElement = new MediaElement
            {
                ScrubbingEnabled = true,
                LoadedBehavior = MediaState.Pause,
                Source = new Uri(destinationPath)
            };

            document.Blocks.Add(new BlockUIContainer(mediaElement) {Margin = new Thickness(0, 10, 0, 5)});
        }

        /// <summary>
        /// Loads the image from its resolved path, corrects orientation, resizes it to MaxImageSize
        /// and crops sketches, then saves a copy into the notes temp folder for display.
        /// </summary>
        private void AddImageAttachmentToDocument(ContentDetails contentDetails,
                                                  Dictionary<FSILocator, string> attachmentPaths,
                                                  FlowDocument document)
        {
            var noteAttachment = (ImageNoteAttachment) Attachments[contentDetails.objectInfo.uuid];
            if (noteAttachment.Locator == null
                || !attachmentPaths.ContainsKey(noteAttachment.Locator))
            {
                HandleMissingAttachment();
                return;
            }

            var attachmentPath = attachmentPaths[noteAttachment.Locator];
            // File.Exists returns false for a null path too, so this also covers an attachment
            // whose file was not cached.
            if (!File.Exists(attachmentPath))
            {
                HandleMissingAttachment();
                return;
            }

            var destinationPath = Path.Combine(IENotesDatabase.NotesTempFolder, Guid.NewGuid().ToString());
            bool isSketch = noteAttachment.TypeUTI == "com.apple.notes.sketch";
            bool isJpeg = noteAttachment.TypeUTI == "public.jpeg";
            // For JPEGs, orientation is read from the file itself; other types use the orientation
            // stored on the attachment.
            var mimeOrientation = isJpeg
                ? MPUtilities.ExtractOrientationFromJPEG(attachmentPath)
                : noteAttachment.Orientation;

            var currentImage = MPUtilities.ResizeAndRotateImage(
                attachmentPath, MaxImageSize, mimeOrientation);

            // Sketches are cropped to their CropRect, with SketchSize passed as the reference
            // size.
            if (isSketch)
            {
                currentImage = MPUtilities.CropImage(
                    currentImage, noteAttachment.CropRect, SketchSize, mimeOrientation);
            }

            // The destination name has no extension. The format is JPEG for JPEG sources and PNG
            // for everything else, including sketches.
            currentImage.Save(destinationPath, isJpeg
                                                   ? System.Drawing.Imaging.ImageFormat.Jpeg
                                                   : System.Drawing.Imaging.ImageFormat.Png);

            // Width uses the processed image's pixel width, but MaxWidth caps the displayed size
            // at 400.
            var image = new Image
            {
                Source = new BitmapImage(new Uri(destinationPath)),

                Width = currentImage.Width,
                MaxWidth = 400
            };
            document.Blocks.Add(new BlockUIContainer(image) {Margin = new Thickness(0, 10, 0, 5)});
        }

        /// <summary>
        /// Renders the link as a clickable control showing the attachment, with an optional cached
        /// preview image path that stays null when not resolved.
        /// </summary>
        private void AddUrlAttachmentToDocument(ContentDetails contentDetails,
                                                Dictionary<FSILocator, string> attachmentPaths,
                                                FlowDocument document)
        {
            string attachmentUUID = contentDetails.objectInfo.uuid;
            var urlAttachment = (UrlNoteAttachment) Attachments[attachmentUUID];

            // Protected URL attachments must have their properties decrypted before Url is read
            // below.
            if (urlAttachment.IsPasswordProtected)
            {
                urlAttachment.DecryptProperties(Decryptor);
            }

            string cachedImagePath = null;
            FSILocator locator = urlAttachment.Locator;
            if (locator != null && attachmentPaths.ContainsKey(locator))
            {
                cachedImagePath = attachmentPaths[locator];
            }

            var link = new Hyperlink(new InlineUIContainer(new UrlNoteAttachmentControl(urlAttachment, cachedImagePath)))
            {
                // new Uri(string) needs an absolute URI and throws UriFormatException otherwise.
                NavigateUri = new Uri(urlAttachment.Url),
                TextDecorations = null,
                Foreground = Brushes.Black
            };

            var paragraph = new Paragraph(link);
            document.Blocks.Add(paragraph);
        }

        private void AddAudioAttachmentToDocument(ContentDetails contentDetails,
                                                  Dictionary<FSILocator, string> attachmentPaths,
                                                  FlowDocument document)
        {
            // Requires a locator with a non-null resolved path. The audio is copied under a GUID
            // name that keeps the extension of the locator's path.
            string attachmentUUID = contentDetails.objectInfo.uuid;
            var audioAttachment = (AudioNoteAttachment) Attachments[attachmentUUID];

            //Don't show if not available
            if (audioAttachment.Locator == null
                || !attachmentPaths.ContainsKey(audioAttachment.Locator))
            {
                HandleMissingAttachment();
                return;
            }

            string cachedAudioPath = attachmentPaths[audioAttachment.Locator];
            if (cachedAudioPath == null)
            {
                HandleMissingAttachment();
                return;
            }

            var destinationPath = Path.Combine(IENotesDatabase.NotesTempFolder, Guid.NewGuid().ToString());
            destinationPath += Path.GetExtension(audioAttachment.Locator.Path);
            File.Copy(cachedAudioPath, destinationPath);

            // The control receives the attachment only after FilePath points at the temp copy.
            audioAttachment.FilePath = destinationPath;
            var container = new InlineUIContainer(new AudioNoteAttachmentControl(audioAttachment));
            var paragraph = new Paragraph(container);
            document.Blocks.Add(paragraph);
        }

        /// <summary>
        /// Empty, so a missing or unresolved attachment adds nothing to the document.
        /// </summary>
        private void HandleMissingAttachment()
        {
        }

        /// <summary>
        /// On the first numbered line, creates a decimal-marked list with 30 px left padding and
        /// adds it to the document. Each call then appends one ListItem, and the returned list is
        /// passed back in for the next line.
        /// </summary>
        private List AddToOrderedList(List<Tuple<string, ContentDetails>> segments,
                                      FlowDocument document,
                                      List orderedList)
        {
            if (orderedList == null)
            {
                orderedList = new List
                {
                    MarkerStyle = TextMarkerStyle.Decimal,
                    Padding = new Thickness(30, 0, 0, 0)
                };
                document.Blocks.Add(orderedList);
            }

            List<Inline> formattedInlines = BuildFormattedInlines(segments);
            var paragraph = new Paragraph();
            paragraph.Inlines.AddRange(formattedInlines);

            var listItem = new ListItem(paragraph);
            orderedList.ListItems.Add(listItem);

            return orderedList;
        }

        /// <summary>
        /// Bulleted, dashed and checkbox lines become a one-row, two-column table: a 20 px marker
        /// column and the formatted text. Any other line becomes a plain paragraph.
        /// </summary>
        private void AddLineToDocument(List<Tuple<string, ContentDetails>> segments, FlowDocument document)
        {
            List<Inline> formattedInlines = BuildFormattedInlines(segments);

            var textSegment = segments[0].Item2;
            var textStyle = GetTextStyle(textSegment.formatting);

            if (IsListStyle(textStyle))
            {
                var paragraph = new Paragraph();
                paragraph.Margin = new Thickness(0);
                paragraph.Inlines.AddRange(formattedInlines);

                Block bulletPoint = null;
                switch (textStyle)
                {
                    case TextStyle.BulletedItem:
                        bulletPoint = new Paragraph(new Run("\u2022"));
                        break;
                    case TextStyle.DashedItem:
                        bulletPoint = new Paragraph(new Run("-"));
                        break;
                    case TextStyle.CheckboxItem:
                        var isChecked = textSegment.formatting.checkboxInfo.state;
                        bulletPoint = CheckboxElement(isChecked);
                        break;
                }

                var table = new Table { Margin = new Thickness(0) };
                table.Columns.Add(new TableColumn { Width = new GridLength(20, GridUnitType.Pixel) });
                table.Columns.Add(new TableColumn());

                var row = new TableRow();
                row.Cells.Add(new TableCell(bulletPoint));
                row.Cells.Add(new TableCell(paragraph));

                var rowGroup = new TableRowGroup();
                rowGroup.Rows.Add(row);

                table.RowGroups.Add(rowGroup);

                document.Blocks.Add(table);
            }
            else
            {
                //NOTE: fixes odd gap between lines in page
                var paragraph = new Paragraph { Margin = new Thickness(0), Padding = new Thickness(0) };

                paragraph.Inlines.AddRange(formattedInlines);

                document.Blocks.Add(paragraph);
            }
        }

        /// <summary>
        /// Draws a 15×15 outlined circle 2 px from the top, with a bold 12 pt tick at (3, 3) when
        /// checked.
        /// </summary>
        private BlockUIContainer CheckboxElement(bool isChecked)
        {
            var canvas = new Canvas();

            var box = new Ellipse();
            box.Width = 15;
            box.Height = 15;
            box.Stroke = Brushes.Black;
            Canvas.SetTop(box, 2);
            canvas.Children.Add(box);

            if (isChecked)
            {
                var tick = new TextBlock(new Run("✓"))
                {
                    FontSize = 12,
                    FontWeight = FontWeights.Bold,
                    FontFamily = new FontFamily("Arial")
                };

                Canvas.SetLeft(tick, 3);
                Canvas.SetTop(tick, 3);
                canvas.Children.Add(tick);
            }

            return new BlockUIContainer(canvas);
        }

        /// <summary>
        /// Turns segments into Runs and merges adjacent segments that share a hyperlink into one
        /// Hyperlink. Segments A(no link), B(x), C(x), D(y) give Run A, Hyperlink x [B, C], then
        /// Hyperlink y [D], closed after the loop.
        /// </summary>
        private List<Inline> BuildFormattedInlines(List<Tuple<string, ContentDetails>> segments)
        {
            var formattedInlines = new List<Inline>();
            var hyperlinkRuns = new List<Run>();

            string currentHyperlink = null;
            foreach (var segment in segments)
            {
                var text = segment.Item1;
                var segmentDetails = segment.Item2;

                var segmentContents = BuildFormattedRun(text, segmentDetails);

                if (currentHyperlink != null && segmentDetails.hyperlink != currentHyperlink)
                {
                    formattedInlines.Add(BuildHyperlink(hyperlinkRuns, currentHyperlink));

                    currentHyperlink = null;
                    // Clearing is safe because the runs were already added to the built
                    // Hyperlink's own inline collection.
                    hyperlinkRuns.Clear();
                }
                if (!String.IsNullOrEmpty(segmentDetails.hyperlink))
                {
                    currentHyperlink = segmentDetails.hyperlink;
                    hyperlinkRuns.Add(segmentContents);
                }
                else
                {
                    formattedInlines.Add(segmentContents);
                }
            }

            if (currentHyperlink != null)
            {
                formattedInlines.Add(BuildHyperlink(hyperlinkRuns, currentHyperlink));
            }

            return formattedInlines;
        }

        /// <summary>
        /// hyperlinkRef must be an absolute URI, or the Uri constructor throws.
        /// </summary>
        private Hyperlink BuildHyperlink(List<Run> content, string hyperlinkRef)
        {
            var hyperlink = new Hyperlink {NavigateUri = new Uri(hyperlinkRef)};
            hyperlink.Inlines.AddRange(content);
            return hyperlink;
        }

        private Run BuildFormattedRun(string contentText, ContentDetails contentDetails)
        {
            var fontAttributes = GetFontAttributes(contentDetails);
            var formattedRun = new Run
            {
                FontSize = fontAttributes.FontSize,
                FontWeight = fontAttributes.IsBold ? FontWeights.Bold : FontWeights.Regular,
                FontStyle = fontAttributes.IsItalic ? FontStyles.Italic : FontStyles.Normal,
            };

            if (fontAttributes.IsUnderline)
            {
                formattedRun.TextDecorations.Add(System.Windows.TextDecorations.Underline);
            }

            formattedRun.Text = contentText;
            return formattedRun;
        }

        /// <summary>
        /// Later steps override earlier ones: a 14 pt regular default, then Title (18 bold) or
        /// Heading (16 bold), then font-name words, then the bit flags, then underline. For
        /// example, Title with font name "x-regular" and flags 2 gives 18 pt, not bold, italic.
        /// </summary>
        private FontAttributes GetFontAttributes(ContentDetails contentDetails)
        {
            FontAttributes fontAttributes = new FontAttributes {FontSize = 14};

            var textStyle = GetTextStyle(contentDetails.formatting);

            if (textStyle == TextStyle.Title)
            {
                fontAttributes.FontSize = 18;
                fontAttributes.IsBold = true;
            }
            else if (textStyle == TextStyle.Heading)
            {
                fontAttributes.FontSize = 16;
                fontAttributes.IsBold = true;
            }

            if (contentDetails.fontInfo != null)
            {
                var fontName = contentDetails.fontInfo.fontName;
                // string.Contains is ordinal and case-sensitive, so only lower-case "bold",
                // "italic" and "regular" match.
                if (fontName.Contains("bold"))
                {
                    fontAttributes.IsBold = true;
                }
                if (fontName.Contains("italic"))
                {
                    fontAttributes.IsItalic = true;
                }
                // Checked last among the name tests, so "regular" clears bold and italic even for
                // Title or Heading. The flag tests below can still set them again.
                if (fontName.Contains("regular"))
                {
                    fontAttributes.IsBold = false;
                    fontAttributes.IsItalic = false;
                }
            }

            if ((contentDetails.fontAttributes & FontAttributeBold) != 0)
            {
                fontAttributes.IsBold = true;
            }
            if ((contentDetails.fontAttributes & FontAttributeItalic) != 0)
            {
                fontAttributes.IsItalic = true;
            }

            if (contentDetails.underline > 0)
            {
                fontAttributes.IsUnderline = true;
            }

            return fontAttributes;
        }

        /// <summary>
        /// Values mirror the integers in the formatting field. The cast in GetTextStyle accepts any
        /// integer, so unlisted values pass through unnamed.
        /// </summary>
        private enum TextStyle
        {
            None = -1,
            Title = 0, //largest font
            Heading = 1, //slightly smaller but bold font
            BulletedItem = 100,
            DashedItem = 101,
            NumberedItem = 102,
            CheckboxItem = 103
        }

        private TextStyle GetTextStyle(FormattingDetails formatting)
        {
            if (formatting == null) return TextStyle.None;
            // Without textStyleSpecified, the field is treated as absent rather than as its
            // default value 0, which would mean Title.
            return !formatting.textStyleSpecified ? TextStyle.None : (TextStyle) formatting.textStyle;
        }

        /// <summary>
        /// Covers NumberedItem too; BuildNoteContent routes numbered lines to AddToOrderedList
        /// before this test is reached.
        /// </summary>
        private bool IsListStyle(TextStyle textStyle) => textStyle >= TextStyle.BulletedItem;

        private bool IsOrderedList(TextStyle textStyle) => textStyle == TextStyle.NumberedItem;
    }
}
