/*
 * Models one displayable piece of a message (text, image, other attachment or digital touch) and
 * exposes what a WPF view or an export needs to draw it as a chat bubble. Each part holds its
 * Message and a Range inside it, and that range selects which tapbacks and stickers among the
 * message's associated messages belong to the part. Setters notify for themselves and for every
 * computed property that reads them. Reading ImageSource starts a background LoadImage, which
 * caches the backup file, optionally writes a downscaled JPEG and decodes a frozen bitmap.
 * MessagePartForExport clones a part for export, and DeleteTempFiles removes its JPEG.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Tasks.Messages;
using iExplorer.Utilities;
using SharpRaven.Data;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    public class MessagePart : INotifyPropertyChanged
    {
        #region Constants
        private const double MaxImageWidth = 300.0;
        private const double MaxImageHeight = 300.0;
        private const double MaxImageWidthForExport = 450.0;
        private const double MaxImageHeightForExport = 450.0;
        /// <summary>
        /// TextBubbleBrush uses blue for the user's own iMessage parts, green for the user's own
        /// non-iMessage parts and gray for everyone else.
        /// </summary>
        public static readonly System.Windows.Media.Color BlueBubbleColor = System.Windows.Media.Color.FromRgb(3, 125, 255);
        public static readonly System.Windows.Media.Color GreenBubbleColor = System.Windows.Media.Color.FromRgb(46, 198, 30);
        public static readonly System.Windows.Media.Color GrayBubbleColor = System.Windows.Media.Color.FromRgb(229, 229, 234);
        /// <summary>
        /// A folder with a random name under the temp directory, created by the static constructor;
        /// CreateResizedImage saves the export JPEGs here.
        /// </summary>
        private static string ExportTempFolder;
        private bool _isFirst = false;
        private bool _isLast = false;
        private Message _messageItem;
        private iExplorer.Utilities.Range _partRange;
        private PartType _type;
        private string _text;
        private bool _isForExport = false;
        private string _exportImagePath;
        private System.Windows.Media.Imaging.BitmapFrame _screenImage;

        /// <summary>
        /// Holds the IsEmojiOnly result under a fixed key for this instance.
        /// </summary>
        private DictionaryCache Cache { get; } = new DictionaryCache();

        #endregion

        #region Properties
        public virtual bool IsFirst
        {
            get => this._isFirst;
            set
            {
                if (this._isFirst == value)
                    return;
                this._isFirst = value;
                // ShowsDateString and ShowsSenderNameString read IsFirst, so their bindings must
                // refresh as well.
                this.OnPropertyChanged("ShowsDateString");
                this.OnPropertyChanged("ShowsSenderNameString");
                this.OnPropertyChanged(nameof(IsFirst));
            }
        }

        public virtual bool IsLast
        {
            get => this._isLast;
            set
            {
                if (this._isLast == value)
                    return;
                this._isLast = value;
                this.OnPropertyChanged("SenderEmblemIsVisible");
                this.OnPropertyChanged(nameof(IsLast));
            }
        }

        public virtual Message MessageItem
        {
            get => this._messageItem;
            protected set
            {
                if (object.Equals(this._messageItem, value))
                    return;
                this._messageItem = value;
                // Almost every display property reads MessageItem, so each of them is notified
                // when it changes.
                this.OnPropertyChanged("IsGroupChat");
                this.OnPropertyChanged("ShowsPersonEmblem");
                this.OnPropertyChanged("ShowsSenderNameString");
                this.OnPropertyChanged("LocalDateTime");
                this.OnPropertyChanged("DateString");
                this.OnPropertyChanged("TimeString");
                this.OnPropertyChanged("ShowsDateString");
                this.OnPropertyChanged("SenderNameString");
                this.OnPropertyChanged("SenderImage");
                this.OnPropertyChanged("SenderInitials");
                this.OnPropertyChanged("HasInitials");
                this.OnPropertyChanged("IsIMessage");
                this.OnPropertyChanged("TextBubbleBrush");
                this.OnPropertyChanged("IsSelf");
                this.OnPropertyChanged("SenderNameStringAlignment");
                this.OnPropertyChanged("SenderEmblemIsVisible");
                this.OnPropertyChanged("TextColor");
                this.OnPropertyChanged("Alignment");
                this.OnPropertyChanged("TapBackHorizontalAlignment");

                OnPropertyChanged(nameof(TapBackMessage));
                OnPropertyChanged(nameof(HasTapback));
                OnPropertyChanged(nameof(ContentPadding));
                OnPropertyChanged(nameof(AssociatedStickers));
                OnPropertyChanged(nameof(SenderPerson));
                this.OnPropertyChanged(nameof(MessageItem));
            }
        }

        public virtual iExplorer.Utilities.Range PartRange
        {
            get => this._partRange;
            protected set
            {
                if (EqualityComparer<iExplorer.Utilities.Range>.Default.Equals(this._partRange, value))
                    return;
                this._partRange = value;
                // Tapback and sticker lookups keep only the associated messages whose range
                // intersects PartRange, so both must be re-read.
                OnPropertyChanged("TapBackMessage");
                OnPropertyChanged(nameof(HasTapback));
                OnPropertyChanged(nameof(ContentPadding));
                OnPropertyChanged(nameof(AssociatedStickers));
                OnPropertyChanged(nameof(PartRange));
            }
        }

        public virtual PartType Type
        {
            get => this._type;
            protected set
            {
                if (this._type == value)
                    return;
                this._type = value;
                this.OnPropertyChanged(nameof(IsEmojiOnly));
                this.OnPropertyChanged(nameof(TextBubbleBrush));
                this.OnPropertyChanged("ImageSource");
                this.OnPropertyChanged(nameof(ImageDisplaySize));
                this.OnPropertyChanged(nameof(ImageDisplayWidth));
                this.OnPropertyChanged(nameof(ImageDisplayHeight));
                this.OnPropertyChanged(nameof(ImageDisplayRect));
                this.OnPropertyChanged(nameof(Type));
            }
        }

        public virtual string Text
        {
            get => this._text;
            protected set
            {
                // The comparison is ordinal, so only an exact change of the text raises
                // notifications.
                if (string.Equals(this._text, value, StringComparison.Ordinal))
                    return;
                this._text = value;
                OnPropertyChanged(nameof(IsEmojiOnly));
                this.OnPropertyChanged(nameof(TextBubbleBrush));

                this.OnPropertyChanged(nameof(Text));
            }
        }

        public bool IsEmojiOnly
        {
            [DebuggerStepThrough]
            get
            {
                // The first read computes the value and stores it in Cache; every later read
                // returns the stored value.
                string key = "iExplorer.Database_Parsing.Backups.SMS.MessagePart." + nameof(IsEmojiOnly);
                bool b;
                if (Cache.Contains(key))
                    b = Cache.Retrieve<bool>(key);
                else if (Type == PartType.Text)
                {
                    // Only text parts are checked with Emojione. Every other part type is treated
                    // as not emoji-only.
                    b = Emojione.Emojione.IsShortEmojiOnlySequence(this.Text);
                    Cache.Store(key, b);
                    return b;
                }
                else
                {
                    b = false;
                    Cache.Store(key, b);
                }

                return b;
            }
        }

        /// <summary>
        /// Null when the part has no Attachment.
        /// </summary>
        public IEBackupPathFSI FSI { [DebuggerStepThrough] get => Attachment?.FSI; }

        /// <summary>
        /// Get-only, so it can be assigned only in constructors; it is set by the attachment
        /// constructor and the copy constructor.
        /// </summary>
        public virtual Attachment Attachment { get; }

        public virtual bool IsForExport
        {
            get => this._isForExport;
            protected set
            {
                if (this._isForExport == value)
                    return;
                this._isForExport = value;
                OnPropertyChanged(nameof(SenderNameString));
                OnPropertyChanged(nameof(SenderImage));
                OnPropertyChanged(nameof(ImageSource));
                OnPropertyChanged(nameof(ImageDisplaySize));
                OnPropertyChanged(nameof(ImageDisplayWidth));
                OnPropertyChanged(nameof(ImageDisplayHeight));
                OnPropertyChanged(nameof(ImageDisplayRect));
                OnPropertyChanged(nameof(ShowParticipantInfoForExport));
                OnPropertyChanged(nameof(ShowsSenderNameString));
                OnPropertyChanged(nameof(IsForExport));
            }
        }

        public string ExportImagePath
        {
            get => this._exportImagePath;
            protected set
            {
                if (string.Equals(this._exportImagePath, value, StringComparison.Ordinal))
                    return;
                this._exportImagePath = value;
                OnPropertyChanged(nameof(ImageSource));
                OnPropertyChanged(nameof(ImageDisplaySize));
                OnPropertyChanged(nameof(ImageDisplayWidth));
                OnPropertyChanged(nameof(ImageDisplayHeight));
                OnPropertyChanged(nameof(ImageDisplayRect));
                OnPropertyChanged(nameof(ExportImagePath));
            }
        }

        private System.Windows.Media.Imaging.BitmapFrame ScreenImage
        {
            get => this._screenImage;
            set
            {
                if (object.Equals(this._screenImage, value))
                    return;
                this._screenImage = value;
                this.OnPropertyChanged(nameof(ScreenImage));
            }
        }

        public virtual bool IsGroupChat => MessageItem.Parent.IsGroupChat;

        #endregion

        #region Creation

        /// <summary>
        /// Creates the export folder once, so that CreateResizedImage can save into it without
        /// checking whether it exists.
        /// </summary>
        static MessagePart()
        {
            ExportTempFolder = Path.Combine(MPUtilities.TempDirectory, Guid.NewGuid().ToString());
            Directory.CreateDirectory(ExportTempFolder);
        }

        /// <summary>
        /// Leaves every field at its default, for derived types that supply their own values
        /// through the virtual members.
        /// </summary>
        protected MessagePart()
        {
        }

        /// <summary>
        /// Sets only the message and the range. The public constructors then set the part type and
        /// its content.
        /// </summary>
        private MessagePart(Message messageItem, iExplorer.Utilities.Range range)
        {
            this.MessageItem = messageItem;
            this.PartRange = range;
        }

        public MessagePart(Message messageItem, iExplorer.Utilities.Range range, string text)
            : this(messageItem, range)
        {
            this.Type = PartType.Text;
            this.Text = text;
        }

        public MessagePart(Message messageItem, iExplorer.Utilities.Range range, Attachment at)
            : this(messageItem, range)
        {
            this.Attachment = at;
            // IsImageType decides whether the part is displayed as a picture or as a generic
            // attachment with a file icon.
            this.Type = at.IsImageType ? PartType.Image : PartType.Attachment;
        }

        public MessagePart(Message messageItem, iExplorer.Utilities.Range range, byte[] payload)
            : this(messageItem, range)
        {
            this.Type = PartType.DigitalTouch;
        }

        #endregion

        #region Original MessagePart

        public MessagePart OriginialMessagePart
        {
            [DebuggerStepThrough]
            get => this._originialMessagePart;
            private set
            {
                if (object.Equals(this._originialMessagePart, value))
                    return;
                this._originialMessagePart = value;
                this.OnPropertyChanged(nameof(OriginialMessagePart));
            }
        }
        private MessagePart _originialMessagePart;

        #endregion

        #region For Export Creation
        /// <summary>
        /// Copy constructor. It copies the visible state, including IsForExport and
        /// ExportImagePath, and records the source in OriginialMessagePart. The bitmap, the
        /// image-load flags and Cache start fresh, so the copy loads its own image.
        /// </summary>
        private MessagePart(MessagePart original)
        {
            this.OriginialMessagePart = original;
            this.IsFirst = original.IsFirst;
            this.IsLast = original.IsLast;
            this.MessageItem = original.MessageItem;
            this.PartRange = original.PartRange;
            this.Type = original.Type;
            this.Text = original.Text;
            this.Attachment = original.Attachment;
            this.IsForExport = original.IsForExport;
            this.ExportImagePath = original.ExportImagePath;
        }

        /// <summary>
        /// The copy is switched to export mode before its image is loaded, so LoadImage reads the
        /// resized export JPEG. For image parts the load runs synchronously on the calling thread,
        /// so the image has been loaded, or the attempt has ended, when this method returns.
        /// </summary>
        public MessagePart MessagePartForExport()
        {
            MessagePart messagePart = new MessagePart(this);
            messagePart.IsForExport = true;
            if (messagePart.Type == PartType.Image)
                messagePart.LoadImage();
            return messagePart;
        }

        /// <summary>
        /// Each piece of split text becomes its own export copy. Its isFirst and isLast values
        /// drive the date header, the sender name and the sender emblem for that piece.
        /// </summary>
        public MessagePart MessagePartForSplit(string text, bool isFirst, bool isLast)
        {
            MessagePart messagePart = this.MessagePartForExport();
            messagePart.Text = text;
            messagePart.IsFirst = isFirst;
            messagePart.IsLast = isLast;
            return messagePart;
        }
        #endregion

        #region Properties used for rendering.

        public DateTime LocalDateTime { [DebuggerStepThrough] get => MessageItem.LocalDateTime; }
        public virtual string DateString { [DebuggerStepThrough] get => this.LocalDateTime.ToLongDateString(); }
        /// <summary>
        /// The date header appears only on the first part of a message that is the first of its
        /// day.
        /// </summary>
        public bool ShowsDateString { [DebuggerStepThrough] get => this.MessageItem.FirstOfDay && this.IsFirst; }
        public virtual string TimeString { [DebuggerStepThrough] get => this.LocalDateTime.ToShortTimeString(); }
        /// <summary>
        /// In export mode with the participant-address setting turned on, the sender's address is
        /// shown instead of the name.
        /// </summary>
        public virtual string SenderNameString => !IsForExport || !Properties.Settings.Default.MessagesPDFShowParticipantAddress ? MessageItem.SenderName : MessageItem.SenderAddress;

        public virtual TextAlignment SenderNameStringAlignment => !this.IsSelf ? TextAlignment.Left : TextAlignment.Right;
        public bool ShowsPersonEmblem => !this.IsSelf && this.IsGroupChat;
        /// <summary>
        /// &amp;&amp; binds tighter than ||. The name is shown on the first part when exporting
        /// with the all-participants setting, and on every part of someone else's message in a
        /// group chat.
        /// </summary>
        public virtual bool ShowsSenderNameString => this.IsFirst && ShowParticipantInfoForExport || !this.IsSelf && this.IsGroupChat;

        public virtual ImageSource SenderImage
        {
            get
            {
                // Export mode uses the thumbnail and screen mode uses ImageForMessages. The
                // anonymous image from the application resources is returned only when there is
                // neither an image nor any initials; with initials but no image, the result is
                // null.
                ImageSource image = this.IsForExport ? this.MessageItem.SenderPerson?.ThumbnailImage : this.MessageItem.SenderPerson?.ImageForMessages;
                if (image == null && !this.HasInitials)
                    return new BitmapImage(new Uri("pack://application:,,,/Images/Messages/Anonymous.png"));
                return image;
            }
        }
        public virtual string SenderInitials { [DebuggerStepThrough] get => this.MessageItem.SenderPerson?.Initials; }
        public virtual bool HasInitials => !string.IsNullOrEmpty(this.SenderInitials);
        public bool SenderEmblemIsVisible => ! this.IsSelf && this.IsLast;

        #endregion

        #region Image

        /// <summary>
        /// Kept as an int so Interlocked can claim it: 0 means no load has started and 1 means one
        /// has. Nothing resets it.
        /// </summary>
        private int _startedImageLoad = 0;
        private bool _attemptedImageLoad = false;
        private BitmapSource _imageSource;

        public bool AttemptedImageLoad
        {
            get => this._attemptedImageLoad;
            set
            {
                if (this._attemptedImageLoad == value)
                    return;
                this._attemptedImageLoad = value;
                this.OnPropertyChanged(nameof(AttemptedImageLoad));
            }
        }

        public void LoadImage()
        {
            // Only the first caller gets past this line. Concurrent or repeated calls return at
            // once, including after a first attempt that failed.
            if (Interlocked.CompareExchange(ref this._startedImageLoad, 1, 0) != 0)
                return;
            try
            {
                // Blocks until the backup file has been copied to the cache, if that has not
                // happened yet.
                if (this.FSI?.CachedFilePath == null)
                    FSI?.CacheFile().Wait();
                // Export parts write a resized JPEG first and then display that file instead of
                // the cached original.
                if (IsForExport)
                    CreateExportImage();
                string filePath = IsForExport ? ExportImagePath : FSI?.CachedFilePath;
                if (filePath == null)
                    return;
                ImageSource = CreateBitmapImage(filePath);
            }
            finally
            {
                // Set whether the load succeeded, returned early or threw.
                AttemptedImageLoad = true;
            }
        }

        /// <summary>
        /// For screen display, DecodePixelWidth is set to the fitted width for a 300×300 box, using
        /// dimensions read from the file without loading it, so only that width is decoded. Export
        /// images are decoded at full size. Freeze lets a bitmap built on the background task be
        /// read from the UI thread.
        /// </summary>
        private BitmapImage CreateBitmapImage(string path)
        {
            BitmapImage bitmapImage = new BitmapImage();
            bitmapImage.BeginInit();
            bitmapImage.UriSource = new Uri(path);
            if (!this.IsForExport)
            {
                System.Drawing.Size imageDimensionsWithoutLoading = MPUtilities.GetImageDimensionsWithoutLoading(path);
                bitmapImage.DecodePixelWidth = (int)this.DetermineImageSize(imageDimensionsWithoutLoading.Width, imageDimensionsWithoutLoading.Height, MessagePart.MaxImageWidth, MessagePart.MaxImageHeight).Width;
            }
            bitmapImage.EndInit();
            bitmapImage.Freeze();
            return bitmapImage;
        }

        public virtual BitmapSource ImageSource
        {
            [DebuggerStepThrough]
            get
            {
                // The getter has a side effect: reading it for an image part with no bitmap starts
                // a background load. Repeated reads before the load finishes start more tasks, but
                // the Interlocked guard in LoadImage lets only one of them do the work.
                if (this._imageSource == null && Type == PartType.Image)
                    Task.Factory.StartNew(new Action(this.LoadImage));
                return this._imageSource;
            }
            set
            {
                if (object.Equals(this._imageSource, value))
                    return;
                this._imageSource = value;
                this.OnPropertyChanged(nameof(ImageDisplaySize));
                this.OnPropertyChanged(nameof(ImageDisplayWidth));
                this.OnPropertyChanged(nameof(ImageDisplayHeight));
                this.OnPropertyChanged(nameof(ImageDisplayRect));
                this.OnPropertyChanged(nameof(ImageSource));
            }
        }

        private Size _imageDisplaySize = Size.Empty;

        public Size ImageDisplaySize
        {
            get
            {
                // Computed once from the bitmap's pixel size fitted into 300×300, with Size.Empty
                // meaning not yet computed. Export images of up to 450 pixels are therefore fitted
                // into 300 again for display.
                if (this._imageDisplaySize.Equals(Size.Empty) && this.ImageSource != null)
                    this._imageDisplaySize = this.DetermineImageSize(this.ImageSource.PixelWidth, this.ImageSource.PixelHeight, MessagePart.MaxImageWidth, MessagePart.MaxImageHeight);
                return this._imageDisplaySize;
            }
        }
        public double ImageDisplayWidth { [DebuggerStepThrough] get => this.ImageDisplaySize.Width; }
        public double ImageDisplayHeight { [DebuggerStepThrough] get => this.ImageDisplaySize.Height; }
        public Rect ImageDisplayRect { [DebuggerStepThrough] get => new Rect(this.ImageDisplaySize); }

        /// <summary>
        /// Runs only once per part. If the resize fails, ExportImagePath stays null and LoadImage
        /// returns without a bitmap.
        /// </summary>
        public void CreateExportImage()
        {
            if (this.ExportImagePath != null)
                return;
            this.ExportImagePath = this.CreateResizedImage(MessagePart.MaxImageWidthForExport, MessagePart.MaxImageHeightForExport);
        }

        /// <summary>
        /// Keeps the aspect ratio by scaling with the smaller of the two ratios. Example: 1200×600
        /// in a 300×300 box gives ratios 0.25 and 0.5, so a = 0.25 and the result is 300×150.
        /// Images already inside the box are returned unchanged, and neither side of a result ever
        /// drops below 1.
        /// </summary>
        private Size DetermineImageSize(int width, int height, double maxWidth, double maxHeight)
        {
            if (width <= maxWidth && height <= maxHeight)
                return new Size(width, height);
            double a = Math.Min(maxWidth / width, maxHeight / height);
            double newWidth = a * width;
            double newHeight = a * height;
            return new Size(Math.Max(1.0, newWidth), Math.Max(1.0, newHeight));
        }

        /// <summary>
        /// Draws the cached file at its fitted size using high-quality bicubic interpolation and
        /// saves it as a JPEG with a random name in ExportTempFolder. It returns that path, or null
        /// when there is no cached file or any exception occurs; exceptions are reported as
        /// warnings.
        /// </summary>
        private string CreateResizedImage(double maxWidth, double maxHeight)
        {
            string filePath = null;
            try
            {
                if (FSI == null || !File.Exists(FSI.CachedFilePath))
                    return null;

                using (System.Drawing.Image img = System.Drawing.Image.FromFile(FSI.CachedFilePath))
                {
                    
                    if (img == null)
                        return null;
                    Size size = DetermineImageSize(img.Width, img.Height, maxWidth, maxHeight);
                    // The cast truncates, so a fitted width of 337.5 becomes 337 pixels.
                    int width = (int)size.Width;
                    int height = (int)size.Height;
                    using (System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(width, height))
                    {
                        using (System.Drawing.Graphics graphics = System.Drawing.Graphics.FromImage(bitmap))
                        {
                            graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                            graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                            graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;
                            graphics.DrawImage(img, new System.Drawing.Rectangle(0, 0, width, height));
                            string resizedPath = Path.Combine(MessagePart.ExportTempFolder, System.Guid.NewGuid().ToString());
                            bitmap.Save(resizedPath, System.Drawing.Imaging.ImageFormat.Jpeg);
                            filePath = resizedPath;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                BugTracker.CaptureException(ex, "Failed to resize image attachment.", ErrorLevel.Warning, null);
            }

            return filePath;
        }

        #endregion

        #region Rendering
        /// <summary>
        /// Emoji-only parts get a null brush, so no bubble color is painted behind them.
        /// </summary>
        public virtual System.Windows.Media.Brush TextBubbleBrush => !this.IsEmojiOnly ? (System.Windows.Media.Brush)new SolidColorBrush(this.IsSelf ? (this.IsIMessage ? MessagePart.BlueBubbleColor : MessagePart.GreenBubbleColor) : MessagePart.GrayBubbleColor) : null;
        public virtual System.Windows.Media.Brush TextColor => this.IsSelf ? Brushes.White : Brushes.Black;

        public string AttachmentName => this.Attachment?.DisplayName;

        public System.Windows.Media.ImageSource AttachmentIcon
        {
            // The icon is looked up by the file extension of the attachment's display name; parts
            // without an attachment get null.
            get => this.AttachmentName != null ? IconManager.GetLargeIcon(System.IO.Path.GetExtension(this.AttachmentName), true, false) : (System.Windows.Media.ImageSource)null;
        }

        #endregion

        #region Sticker / Tapback Stuff

        /// <summary>
        /// Adds 20 units of top padding when a tapback matches this part.
        /// </summary>
        public Thickness ContentPadding => !this.HasTapback ? new Thickness() : new Thickness(0.0, 20.0, 0.0, 0.0);
        public bool HasTapback => this.TapBackMessage != null;

        public virtual HorizontalAlignment Alignment => !this.IsSelf ? HorizontalAlignment.Left : HorizontalAlignment.Right;
        public virtual bool IsIMessage => MessageItem.IsIMessage;
        public virtual bool IsSelf => MessageItem.IsFromMe;
        private bool ShowParticipantInfoForExport => IsForExport && Properties.Settings.Default.MessagesPDFShowAllParticipants;

        /// <summary>
        /// Non-text parts export a placeholder instead of content. txt gives "[full date/time]
        /// sender: text". csv gives name, address, general date, text, the attachment's display
        /// path within the backup, and the iMessage flag. An unknown part type or export type
        /// throws.
        /// </summary>
        public string ExportString(MessageExportType exportType)
        {
            string str = "";
            switch (this.Type)
            {
                case PartType.Attachment:
                    str = "<attachment>";
                    break;
                case PartType.Image:
                    str = "<image>";
                    break;
                case PartType.DigitalTouch:
                    str = "<digital touch message>";
                    break;
                case PartType.Text:
                    str = this.Text;
                    break;
                default:
                    throw new Exception("Unknown message part type");
            }

            switch (exportType)
            {
                case MessageExportType.txt:
                    return string.Format("[{0:F}] {1}: {2}", this.LocalDateTime, this.MessageItem.SenderName, str);
                case MessageExportType.csv:
                    return IEBackupUtilities.JoinValuesAsCSVRow(MessageItem.SenderName, MessageItem.SenderAddress,
                        this.LocalDateTime.ToString("G"), str,
                        Attachment?.FSI?.BackupRootFSI?.GetDisplayPathToDecendant(Attachment.FSI), this.IsIMessage.ToString());
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Deletes the export JPEG, ignores any failure, and clears the path so that a later
        /// CreateExportImage would write a new file. Clearing the path raises change notifications,
        /// which the outer catch also covers.
        /// </summary>
        public void DeleteTempFiles()
        {
            try
            {
                if (ExportImagePath == null)
                    return;
                try
                {
                    File.Delete(ExportImagePath);
                }
                catch
                {
                }
                ExportImagePath = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns the last tapback among the message's associated messages whose range intersects
        /// this part's range. It is null when none match or when AssociatedMessages is null.
        /// </summary>
        public virtual Message TapBackMessage => this.MessageItem.AssociatedMessages?.FindAll(x => x.IsTapback && this.PartRange.Intersects(x.AssociatedMessageRange)).LastOrDefault<Message>();
        /// <summary>
        /// Null when AssociatedMessages is null; otherwise a list that may be empty.
        /// </summary>
        public virtual List<Message> AssociatedStickers => this.MessageItem.AssociatedMessages?.FindAll(x => x.IsSticker && this.PartRange.Intersects(x.AssociatedMessageRange));

        #endregion

        #region Sender Image
        public virtual ABPerson SenderPerson => this.MessageItem.SenderPerson;
        #endregion

        public override string ToString()
        {
            return $"Message From {this.SenderNameString}";
        }

        /// <summary>
        /// The tapback is placed on the side opposite the bubble's own alignment.
        /// </summary>
        public HorizontalAlignment TapBackHorizontalAlignment => !this.IsSelf ? System.Windows.HorizontalAlignment.Right : System.Windows.HorizontalAlignment.Left;

        #region INotifyPropertyChanged
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The handler is copied to a local first, so a subscriber removed between the null check
        /// and the call cannot cause a null invocation.
        /// </summary>
        public virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler changedEventHandler = this.PropertyChanged;
            if (changedEventHandler == null)
                return;
            changedEventHandler(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion

        /// <summary>
        /// ExportString handles each of these four values and throws for any other value.
        /// </summary>
        public enum PartType
        {
            Text = 0,
            Image = 1,
            Attachment = 2,
            DigitalTouch = 3,
        }
    }
}
