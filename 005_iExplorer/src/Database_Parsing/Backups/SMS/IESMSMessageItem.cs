/*
 * Wraps one row from an iOS messages database inside a backup and turns its raw fields into values
 * for WPF bindings, for text and CSV export, and for PDF export. Code outside this class fills the
 * public fields directly. The derived properties then work from those fields: the timestamp is
 * converted once and cached, and names and pictures are looked up by phone number or handle in the
 * backup's address book. OwnerIsSelf picks the bubble side, colours and tail transform.
 * SplitVeryLongMessage cuts long text into parts of at most 20 lines, and SplitMessage uses
 * CopyBasics to turn text plus attachments into separate items. Several getters change state as a
 * side effect (Message, Sender, VCardName, GetOwnerImage), and NullPDFImages clears the cached PDF
 * images between exports.
 */
using System;
using System.Data.SQLite;
using System.Windows;
using System.Collections.Generic;
using System.Windows.Media;
using System.Windows.Media.Imaging;

using iExplorer.Database_Parsing.Backups;
using iExplorer.Utilities;
using System.Text.RegularExpressions;
using System.Linq;
using System.Windows.Threading;
using PdfSharp.Drawing;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    /// <summary>
    /// Most fields are public and are read every time a property is evaluated, but DateTimeValue,
    /// IsVeryLong and PDFContactImage cache their first result, so changing a field after the first
    /// read does not change those values.
    /// </summary>
    class IESMSMessageItem
    {
        //for splitting up very long messages that don't show well
        private const int VeryLongLineMax       = 20;
        /// <summary>
        /// VeryLongLineMax does three jobs: it is the text length at or below which splitting is
        /// never tried, the threshold for the estimated row count, and the number of cut lines per
        /// part. VeryLongCharPerLineMax is the length of each cut piece.
        /// </summary>
        private const int VeryLongCharPerLineMax= 80;

        //generic properties
        public SMSDatabaseType  _SmsDbType;
        /// <summary>
        /// Copied unchanged by Clone and CopyBasics, so every part split from one row keeps that
        /// row's id.
        /// </summary>
        public UInt32           _rowID;
	    private Visibility      _textVisibility;
	    private Visibility      _imageVisibility        = Visibility.Collapsed;
        private Visibility      _vcardVisibility        = Visibility.Collapsed;
        private Visibility      _embossTextVisibility;
        private int             _imageMargin            = 0;
        /// <summary>
        /// When true, Message returns an empty string whatever _message holds; only Clone sets it,
        /// when it is called with cloneMessage false.
        /// </summary>
        bool                    _msgOverride            = false;

        
        //sqlite310 properties
        public string   _date;
        /// <summary>
        /// Filled on the first read of DateTimeValue. CopyBasics copies it but Clone does not, so a
        /// clone converts _date again.
        /// </summary>
        private DateTime? _dateTimeValue            = null;
        /// <summary>
        /// When true, DateTimeValue counts seconds from 2001 even for rows that are not iMessage.
        /// </summary>
        public Boolean  _useIMessageDateFormatAnyways;
        public string   _contactAddress;
        /// <summary>
        /// Sender can overwrite this with a placeholder or with an address book name.
        /// </summary>
        public string   _contactName;       // same as cachedSender.
        public string   _message;
        /// <summary>
        /// Clone with cloneAttachments false sets this to null, so every reader checks for null
        /// before using Count or an index.
        /// </summary>
        public  List<IEFileSystemItem> _attachmentFSIs= new List<IEFileSystemItem>();
        /// <summary>
        /// Filled only through AddAttachmentGuid; Clone shares this same list with the clone.
        /// </summary>
        private List<string> _attachmentGuids = new List<string>();
        public string[] _recipients;

        /// <summary>
        /// A nonzero value takes priority over the room name and the address in GroupID.
        /// </summary>
        public UInt32   _groupID;
        /// <summary>
        /// Used by OwnerIsSelf only when the database type is not IOS6 and MadridFlags is 0; the
        /// value 2 marks a received message.
        /// </summary>
        public UInt32   _flags;


        //sms_II properties
        public List<SMSMessagePiece> _pieces;

        //imessage properties
        private bool _isIMessage = false;
        /// <summary>
        /// Set through MadridRoomName, which turns an empty string into null, so IsChatRoomMessage
        /// can test for null alone.
        /// </summary>
        private string _madridRoomName;
        public string _madridHandle;
        public string _madridAccount;
        public string _myPhoneNumber;
        /// <summary>
        /// OwnerIsSelf reads bit 0x04 of this value whenever it is nonzero.
        /// </summary>
        private UInt32 _madridFlags = 0;
        private UInt32 _UIFlags;
        /// <summary>
        /// Read only when _SmsDbType is IOS6.
        /// </summary>
        public bool _is_from_me;

        /// <summary>
        /// Every name and picture lookup goes through this root's fsi_AddressBook, and the owner
        /// fallbacks use its MeNumber.
        /// </summary>
        private  IEBackupFSI _backupRootFSI;

        //pdf export properties
        public double PDFBoxWidth;
        /// <summary>
        /// Public sizes for PDF layout. Nothing in this class reads or writes them.
        /// </summary>
        public double PDFBoxHeight;
        public double PDFTextHeight;
        public double PDFImageWidth;
        public double PDFImageHeight;
        public BitmapImage PDFImage;
        /// <summary>
        /// Cache for the PDFContactImage property, cleared by NullPDFImages.
        /// </summary>
        private XImage _PDFContactImage;

        #region New Init
        /// <summary>
        /// _SmsDbType keeps its default value here, so OwnerIsSelf skips the IOS6 branch unless the
        /// field is set later.
        /// </summary>
        public IESMSMessageItem(IEBackupFSI backupRootFSI)
        {
            _backupRootFSI = backupRootFSI;
        }
        public IESMSMessageItem(IEBackupFSI backupRootFSI, SMSDatabaseType dbType)
        {
            _backupRootFSI = backupRootFSI;
            _SmsDbType = dbType;
        }

        #endregion //New Init



        #region Public Interface

        /// <summary>
        /// Picks a key that groups messages into one conversation. Reading it throws when no usable
        /// key is found.
        /// </summary>
        public string GroupID
        {
            get
            {                
                string retStr = null;

                // Checked in priority order. For example, with _groupID 0, room name "chat1" and
                // any address, the result is "chat1"; with _groupID 7 the result is "7".
                if (this._groupID > 0)
                    retStr = this._groupID.ToString();
                else if (this._madridRoomName != null)
                    retStr = this._madridRoomName;
                else if (this._contactAddress != null)
                    retStr = this._contactAddress;

                // An address that is an empty string falls through to here and throws, just as an
                // all-null row does.
                if (retStr == null || retStr.Length == 0)
                    throw new Exception("Invalid Group ID");

                return retStr;
            }
        }

        public string Date 
        { 
            get 
            {
                // Calling ToString on a null _date throws NullReferenceException, so DateTimeValue
                // needs _date to be set first.
                return _date.ToString(); 

            } 
        }        

        public DateTime DateTimeValue
        {
            get
            {
                // The first result is kept for good. If IsIMessage or the override flag changes
                // after the first read, the date already cached does not change.
                if (!_dateTimeValue.HasValue)
                {
                    DateTime d;
                    // _date must hold a non-negative whole number; Convert.ToUInt64 throws
                    // FormatException for any other text. The number is then read as seconds from
                    // the 2001 or the 1970 epoch, depending on the flags below.
                    UInt64 dateVal = Convert.ToUInt64(Date);
                    // older iPhones used to just use UTC date
                    // ending in iOS6, I think ("Just" ...iOS6 )
                    // ...and now it's ending again, in iOS8
                    if(this.IsIMessage || _useIMessageDateFormatAnyways)
                        d = MPUtilities.ConvertSecondsFrom2001ToDateTime(dateVal); //(UTC time format prior to iOS7 for the HK SMS Database)
                    else
                        d = MPUtilities.ConvertSecondsFrom1970ToDateTime(dateVal); //(Other platforms use the offset from epoc time for timekeeping. still stored as UTC)

                    _dateTimeValue = d;
                }
                return _dateTimeValue.Value;
            }
        }

        public string DateString
        {
            get
            {
                DateTime d = DateTimeValue;
                d = d.ToLocalTime();

                // Month name, zero-padded day and four-digit year, followed by the current
                // culture's short time pattern. In an en-US culture that gives "Mar 05, 2014 3:07
                // PM".
                string dString = "MMM dd, yyyy";

                string r = d.ToString(dString) + " " + d.ToString("t");
                return r;
            }
        }

        public Visibility TextVisibility 
        { 
            get { return _textVisibility; } 
            set { _textVisibility = value; } 
        }

        public Visibility ImageVisibility 
        { 
            get { return _imageVisibility; } 
            set { _imageVisibility = value; } 
        }

        public Visibility VCardVisibility 
        { 
            get { return _vcardVisibility; } 
            set { _vcardVisibility = value; } 
        }

        public Visibility EmbossTextVisibility
        { 
            get { return _embossTextVisibility; } 
            set { _embossTextVisibility = value; } 
        }

        public int ImageMargin
        {
            get { return _imageMargin; } 
            set { _imageMargin = value; } 
        }

        public string Message 
        { 
            get 
            {
                // A null _message short-circuits to an empty string before _pieces is checked, so
                // the pieces are used only when _message is exactly the empty string.
                if(_message == null)
                {
                    return "";
                }
                // Clone relies on this: a clone made without its message text shows nothing.
                if(_msgOverride)
                {
                    return ""; // dont show message if metadata is overriding it
                }
                else if (String.IsNullOrEmpty(_message) && _pieces != null)
                {
                    // Only the first text/plain piece is used, and its bytes are decoded as ASCII.
                    // The result is stored in _message, so later reads skip this loop. This path
                    // returns before the replacement step below, so that step does not run on the
                    // first read of piece text.
                    foreach (SMSMessagePiece piece in _pieces)
                    {
                        if (piece.type == "text/plain")
                        {
                            if (piece.data != null)
                                _message = MPUtilities.ByteArrayToASCII(piece.data);

                            return _message;
                        }
                    }
                }
                
                 // Removes every object replacement character and writes the cleaned text back
                 // into _message, so every later read returns the stripped text.
                 _message = _message.Replace("￼", "");
                 
                 return _message;
             } 
        }

        public string Sender
        {
            get 
            {
                // With no address, the name is replaced with a placeholder and returned, even if a
                // name was already set.
                if (String.IsNullOrEmpty(_contactAddress))
                    _contactName = "[Unknown Contact]";
                

                // A name that is already set wins, so the address book is searched at most once
                // unless the lookup returns nothing.
                if (_contactName != null && _contactName.Length > 0)
                    return _contactName;
                else
                {
                    // The found name is cached in _contactName. If no person matches, the result
                    // is null or an empty string.
                    Address_Book.ABPerson p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);

                    if (p != null)
                        _contactName = p.Name;

                    return _contactName;
                }
            } 
        }


        public string OwnerName
        {
            get
            {
                Address_Book.ABPerson p = null;

                // For a received message with an address, a direct match on that address wins
                // before the iMessage and SMS rules below are tried.
                if (!OwnerIsSelf && !String.IsNullOrEmpty(this._contactAddress))
                {
                    p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);
                    if (p != null)
                        return p.Name;
                }

                // For an iMessage, a sent message resolves through _madridAccount, or through the
                // backup's MeNumber when there is no account, and falls back to the account text
                // or "Me". A received message resolves through the handle and then the address,
                // and falls back to the handle, which can be null.
                if (this.IsIMessage)
                {
                    if (OwnerIsSelf)
                    {
                        if (this._madridAccount != null)
                        {
                            // I'm not seeing this used in IncomingMessage database parsing
                            // it's OutgoingMessage.
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridAccount);
                            if (p == null)
                                return this._madridAccount;    
                        }
                        else
                        {
                            string n = _backupRootFSI.MeNumber;
                            if(n != null && n.Length > 0)
                            {
                                p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(n);
                            }

                            if (p == null)
                                return "Me";
                        }
                    }
                    else
                    {
                        if (this._madridHandle != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridHandle);
                        else if (this._contactAddress != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);

                        if (p == null)
                            return this._madridHandle;
                    }

                    return p.Name;
                }
                else
                {
                    // For SMS, a sent message tries _myPhoneNumber and then MeNumber, and falls
                    // back to whichever of those is non-null, or "Me". A received message tries
                    // the address and then the handle, and falls back to the address.
                    if (OwnerIsSelf)
                    {
                        if (this._myPhoneNumber != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._myPhoneNumber);

                        if (p == null)
                        {
                            String n = this._backupRootFSI.MeNumber;
                            if (n != null && n.Length > 0)
                            {
                                p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(n);
                            }

                            if (p == null)
                            {
                                if (this._myPhoneNumber != null)
                                    return this._myPhoneNumber;
                                else if (n != null)
                                    return n;
                                else
                                    return "Me";
                            }
                        }
                    }
                    else
                    {
                        if (this._contactAddress != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);
                        else if (this._madridHandle != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridHandle);

                        if (p == null)
                            return this._contactAddress;

                    }

                    return p.Name;
                }
            }

        }

        public string FirstName
        {
            get
            {                
                Address_Book.ABPerson p = null;

                // Follows the same lookup keys as OwnerName but returns the person's first name,
                // and it has no early match on the address. When nothing matches, a sent iMessage
                // returns _madridAccount and a sent SMS returns _myPhoneNumber, either of which
                // may be null.
                if (this.IsIMessage)
                {
                    if (OwnerIsSelf)
                    {
                        if (this._madridAccount != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridAccount);

                        if (p == null)
                        {
                            String n = this._backupRootFSI.MeNumber;
                            if (n != null && n.Length > 0)
                            {
                                p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(n);
                            }

                            if (p == null)
                                return this._madridAccount;
                        }
                    }
                    else
                    {
                        if(this._madridHandle != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridHandle);
                        else if (this._contactAddress != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);

                        if (p == null)
                            return this._madridHandle;
                    }

                    return p.FirstName;
                }
                else
                {

                    if (OwnerIsSelf)
                    {
                        if (this._myPhoneNumber != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._myPhoneNumber);
                        
                        if(p == null)
                        {
                            String n = this._backupRootFSI.MeNumber;
                            if (n != null && n.Length > 0)
                            {
                                p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(n);
                            }

                            if (p == null)
                                return this._myPhoneNumber;
                        }
                    }
                    else
                    {
                        if (this._contactAddress != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);
                        else if (this._madridHandle != null)
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridHandle);

                       
                        if (p == null)
                            return this._contactAddress;
                        
                    }

                    return p.FirstName;
                }
            }
        }

        public ImageSource OwnerImage
        {
            get
            {
                return this.GetOwnerImage(false);
            }
        }

        public ImageSource PDFOwnerImage
        {
            get
            {
                return this.GetOwnerImage(true);
            }
        }

        /// <summary>
        /// Resolves the owner in two passes. The first tries one key chosen by service and
        /// direction. The second, run only if the first found no one, tries the self number or
        /// MeNumber for sent messages, or the address and then the handle for received ones.
        /// isForPDF chooses the person's PDF image or on-screen image.
        /// </summary>
        private ImageSource GetOwnerImage(bool isForPDF)
        {
            Address_Book.ABPerson p = null;

            if (this.IsIMessage)
            {
                if (OwnerIsSelf)
                {
                    if (this._madridAccount != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridAccount);
                }
                else
                {
                    if (this._madridHandle != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridHandle);
                }
            }
            else
            {
                if (OwnerIsSelf)
                {
                    if (this._myPhoneNumber != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._myPhoneNumber);
                }
                else
                {
                    if (this._contactAddress != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);
                }
            }

            if (p == null)
            {
                if (OwnerIsSelf)
                {
                    if (this._myPhoneNumber != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._myPhoneNumber);
                    else
                    {
                        String n = this._backupRootFSI.MeNumber;
                        if (n != null && n.Length > 0)
                        {
                            // This side effect stores MeNumber in _myPhoneNumber, so later SMS
                            // name lookups for this item use that number directly.
                            this._myPhoneNumber = n;
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(n);
                        }
                    }
                }
                else
                {
                    if (this._contactAddress != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);
                    else if (this._madridHandle != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridHandle);
                }
            }

            if (p == null)
            {
                // A generic user picture from the application's resources, used when no person
                // matches.
                return new BitmapImage(new Uri("pack://application:,,,/Images/Address Book Icons/GenericUser.png"));
            }

            return isForPDF ? p.PDFImage : p.Image;
        }

        /// <summary>
        /// Clears this item's PDF images and the cached PDF images of the matching person, so the
        /// next PDF export builds them again.
        /// </summary>
        public void NullPDFImages()
        {
            PDFImage = null;
            _PDFContactImage = null;
            Address_Book.ABPerson p = GetPerson();
            if (p != null)
            {
                p.PDFContactImage = null;
                p.ClearPDFImage();
            }
        }

        public XImage PDFOwnerXImage
        {
            get
            {
                return this.GetOwnerXImage();
            }
        }

        /// <summary>
        /// Uses the same two-pass lookup as GetOwnerImage, including the write to _myPhoneNumber,
        /// but returns the person itself or null and has no picture fallback.
        /// </summary>
        private Address_Book.ABPerson GetPerson()
        {
            Address_Book.ABPerson p = null;

            if (this.IsIMessage)
            {
                if (OwnerIsSelf)
                {
                    if (this._madridAccount != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridAccount);
                }
                else
                {
                    if (this._madridHandle != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridHandle);
                }
            }
            else
            {
                if (OwnerIsSelf)
                {
                    if (this._myPhoneNumber != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._myPhoneNumber);
                }
                else
                {
                    if (this._contactAddress != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);
                }
            }

            if (p == null)
            {
                if (OwnerIsSelf)
                {
                    if (this._myPhoneNumber != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._myPhoneNumber);
                    else
                    {
                        String n = this._backupRootFSI.MeNumber;
                        if (n != null && n.Length > 0)
                        {
                            this._myPhoneNumber = n;
                            p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(n);
                        }

                    }
                }
                else
                {
                    if (this._contactAddress != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._contactAddress);
                    else if (this._madridHandle != null)
                        p = this._backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(this._madridHandle);
                }
            }
            return p;
        }

        /// <summary>
        /// The XImage is cached on the person, not on this item, so all messages from one contact
        /// share a single conversion. No matching person gives null, not the generic picture.
        /// </summary>
        private XImage GetOwnerXImage()
        {
            Address_Book.ABPerson p = null;
            p = GetPerson();
            if (p != null)
            {
                // If the person's PDF image is null, or is not a BitmapSource, nothing is stored,
                // and the conversion is tried again on the next call.
                if (p.PDFContactImage == null)
                {
                    ImageSource origImg = GetOwnerImage(true);
                    if (origImg != null)
                    {
                        // just in case
                        if (origImg.Dispatcher == null || origImg.Dispatcher == Dispatcher.CurrentDispatcher)
                            p.PDFContactImage = PdfSharp.Drawing.XImage.FromBitmapSource(origImg as BitmapSource);
                        else
                        {
                            // Creating XImage must be done on UI thread, Object might be frozen so
                            // cloning also doesn't help. Since this is only for image and sms export
                            // we're not going to be fancy about saving it between export runs.
                            Dispatcher d = origImg.Dispatcher;
                            // Invoke is synchronous: the export thread waits here until the
                            // image's own thread has built the XImage. A frozen image has a null
                            // Dispatcher and takes the direct path above.
                            d.Invoke(new Action(() => 
                            {
                                p.PDFContactImage = PdfSharp.Drawing.XImage.FromBitmapSource(origImg as BitmapSource);
                            }) );
                        }
                    }
                }
                return p.PDFContactImage;
            }
            return null;
        }

        public Boolean IsIMessage
        {
            get{return _isIMessage;}
            set{_isIMessage = value;}
        }

        public string MadridRoomName
        {
            get { return _madridRoomName; }
            set
            {
                // Empty and null both end up as null. For example, setting "" makes
                // IsChatRoomMessage false.
                if (value != null)
                {
                    _madridRoomName = value;
                    if (_madridRoomName.Length == 0)
                        _madridRoomName = null;
                }
                else
                    _madridRoomName = null;
            }
        }

        public Boolean IsChatRoomMessage
        {
            get
            {
                return _madridRoomName == null ? false : true;
            }
        }

        public uint MadridFlags
        {
            get { return _madridFlags; }
            set { _madridFlags = value; }
        }

        public uint UIFlags
        {
            get { return _UIFlags; }
            set { _UIFlags = value; }
        }


        /// <summary>
        /// Another name for OwnerIsSelf, for bindings.
        /// </summary>
        public Boolean OutgoingMessage
        {
            get
            {
                return this.OwnerIsSelf;
            }
        }
        /// <summary>
        /// Decides the direction of the message; most layout and colour properties follow from it.
        /// </summary>
        public Boolean OwnerIsSelf
        {
            get
            {
                
                // For IOS6 databases only the is_from_me column counts.
                if (_SmsDbType == SMSDatabaseType.IOS6)
                    return this._is_from_me;

                // Otherwise, nonzero iMessage flags decide by bit 0x04. For example, 0x05 gives
                // sent and 0x01 gives received.
                if (this.MadridFlags > 0)
                    return Convert.ToBoolean(_madridFlags & 0x04);

                // Otherwise, only _flags equal to 2 counts as received. The values 0, 3 and any
                // other count as sent.
                return Convert.ToBoolean(this._flags != 2);
            }

        }

        /// <summary>
        /// Returns the live list, not a copy, and may return null after Clone.
        /// </summary>
        public List<IEFileSystemItem> AttachmentFSIs
        {
            get
            {
                return this._attachmentFSIs;
            }
        }

        public void AddAttachmentGuid(string guid)
        {
            this._attachmentGuids.Add(guid);
        }

        public string[] AttachmentGuids
        {
            get
            {
                // Each call returns a new array, so changes to that array do not reach the item.
                return this._attachmentGuids.ToArray();
            }
        }
        
        public string FaceBoxAlignmentBinding
        {
            get
            {
                return OwnerIsSelf ? "Right" : "Left";
            }
        }

        public HorizontalAlignment MessageTailSide
        {
            get
            {
                return OwnerIsSelf ? HorizontalAlignment.Right : HorizontalAlignment.Left;
            }
        }

        public SolidColorBrush BorderColor
        {
            get       
            {
                // A new brush on every read; the colour is the same for every message.
                return new SolidColorBrush(Color.FromRgb(0x73, 0x73, 0x73));
            }
        }
 
        public SolidColorBrush TextColor
        {
            get
            {
                return OwnerIsSelf ? new SolidColorBrush(Colors.White) : new SolidColorBrush(Colors.Black);
            }
        }

        /// <summary>
        /// Looks the brush up in the active main window's resources: blue for sent iMessages, green
        /// for sent SMS, gray for received messages. FindResource throws if the key is missing.
        /// </summary>
        public LinearGradientBrush TailColor
        {
            get
            {
                if (OwnerIsSelf)
                {
                    if (this._isIMessage)
                        return (LinearGradientBrush)IEMainWindow.ActiveWindow.FindResource("blueSpeechBubbleTailBrush");
                    else
                        return (LinearGradientBrush)IEMainWindow.ActiveWindow.FindResource("greenSpeechBubbleTailBrush");
                }
                else
                {
                    return (LinearGradientBrush)IEMainWindow.ActiveWindow.FindResource("graySpeechBubbleTailBrush");
                }
            }
        }
        public LinearGradientBrush TextBoxColor
        {
            get
            {
                if (OwnerIsSelf)
                {
                    if (this._isIMessage)
                        return (LinearGradientBrush)IEMainWindow.ActiveWindow.FindResource("blueSpeechBubbleBrush");
                    else
                        return (LinearGradientBrush)IEMainWindow.ActiveWindow.FindResource("greenSpeechBubbleBrush");
                }
                else
                {
                    return (LinearGradientBrush)IEMainWindow.ActiveWindow.FindResource("graySpeechBubbleBrush");
                }
            }
        }


        /// <summary>
        /// For a sent message the tail is mirrored and then moved 20 units right. A point at x=5
        /// goes to -5 and then to 15, so a shape from x 0 to 20 stays in that range, facing the
        /// other way. A received message gets an identity scale.
        /// </summary>
        public Transform SpeechBubbleTailDirection
        {
            get
            {
                Transform tr = null;

                if (OwnerIsSelf)
                {
                    tr = new TransformGroup()
                    {
                        Children = 
                        { 
                            new ScaleTransform(-1, 1), 
                            new TranslateTransform(20, 0) 
                        }
                    };
                }
                else
                {
                    tr = new ScaleTransform(1,1);
                }
                return tr;
            }
        }

        /// <summary>
        /// Looks only at the first attachment. AttachmentImage already returns non-null only for an
        /// image extension with a display image, so an image file whose DisplayImage is null counts
        /// as no image.
        /// </summary>
        public Boolean DoesMessageContainImage
        {
            get
            {
                if (AttachmentImage != null)
                {
                    List<IEFileSystemItem> attachments = new List<IEFileSystemItem>();
                    attachments = AttachmentFSIs;

                    IEFileSystemItem attachment = attachments[0];
                    if (MPUtilities.IsImageTypeExtension(MPUtilities.getFileExtension(attachment.DisplayName)))
                        return true;
                    else
                        return false;
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Looks only at the first attachment and decides by its file extension alone.
        /// </summary>
        public Boolean DoesMessageContainVCard
        {
            get
            {
                if (_attachmentFSIs != null && _attachmentFSIs.Count > 0)
                {
                    List<IEFileSystemItem> attachments = new List<IEFileSystemItem>();
                    attachments = AttachmentFSIs;

                    IEFileSystemItem attachment = attachments[0];
                    if (MPUtilities.IsVCardTypeExtension(MPUtilities.getFileExtension(attachment.DisplayName)))
                        return true;
                    else
                        return false;
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Name colour for the contact card: dark blue for a sent iMessage, dark green for a sent
        /// SMS, gray for a received message.
        /// </summary>
        public SolidColorBrush VCardNameColor
        {
            get
            {
                if (OwnerIsSelf)
                {
                    if (this._isIMessage)
                        return new SolidColorBrush(Color.FromRgb(41, 66, 137));
                    else
                        return new SolidColorBrush(Color.FromRgb(12, 98, 20));
                }
                else
                {
                    return new SolidColorBrush(Color.FromRgb(85, 85, 85));
                }
            }
        }

        /// <summary>
        /// Looks only at the first attachment and returns "" unless it has a vCard extension.
        /// </summary>
        public string VCardName
        {
            get
            {
                if (_attachmentFSIs != null && _attachmentFSIs.Count > 0)
                {
                    List<IEFileSystemItem> attachments = new List<IEFileSystemItem>();
                    attachments = AttachmentFSIs;

                    IEFileSystemItem attachment = attachments[0];

                    
                    //get extension
                    if (MPUtilities.IsVCardTypeExtension(MPUtilities.getFileExtension(attachment.DisplayName)))
                    {
                        //only do this when forming a vCard.
                        _message = String.Format("Attachment: {0}", attachment.DisplayName);
                        return MPUtilities.StripExtensionFromFileName(attachment.DisplayName);
                    }
                    else
                    {
                        return "";
                    }
                }
                else
                {
                    return "";
                }


            }
        }

        public ImageSource vCardImage
        {
            get
            {

                if (_attachmentFSIs != null && _attachmentFSIs.Count > 0)
                {
                    IEFileSystemItem attachment = _attachmentFSIs[0];

                    // Contains matches anywhere in the name, not only at the end. The ".loc.vcf"
                    // test comes first because every such name also contains ".vcf" and would
                    // otherwise get the person icon.
                    if (attachment.DisplayName.Contains(".loc.vcf"))
                        return new BitmapImage(new Uri("pack://application:,,,/Images/Attachment Images/Location_Pin.png"));
                    else if (attachment.DisplayName.Contains(".vcf"))
                        return new BitmapImage(new Uri("pack://application:,,,/Images/Attachment Images/VCard_Person.png"));
                    else
                        return null;
                }
                else
                {
                    return null;
                }
            }
        }

        public ImageSource AttachmentImage
        {
            get
            {

                // Only the first attachment is checked. A non-image first attachment gives null
                // even if later ones are images.
                if (_attachmentFSIs != null && _attachmentFSIs.Count > 0)
                {
                    IEFileSystemItem attachment = _attachmentFSIs[0];

                    string str_filepath = null;
                    if (MPUtilities.IsImageTypeExtension(MPUtilities.getFileExtension(attachment.DisplayName)))
                    {
                        str_filepath = attachment.CachedFilePath;
                        return attachment.DisplayImage;
                    }
                }
                
                return null;
            }
        }


        /// <summary>
        /// idx must be a valid index into _attachmentFSIs when cloneAttachments is true.
        /// _attachmentGuids, _pieces and _recipients are shared with the clone, not copied. Unlike
        /// CopyBasics, _dateTimeValue is not copied.
        /// </summary>
        public IESMSMessageItem Clone(IEBackupFSI buRootFSI, bool cloneMessage, bool cloneAttachments, int idx)
        {
            // The root passed in is replaced below with this item's own _backupRootFSI, so lookups
            // on the clone use this item's address book.
            IESMSMessageItem ret = new IESMSMessageItem(buRootFSI);

            if (cloneAttachments)
            {
                List<IEFileSystemItem> tmp = new List<IEFileSystemItem>();
                // The clone gets a new one-element list, so changing it does not touch this item's
                // list.
                tmp.Add(_attachmentFSIs[idx]);
                ret._attachmentFSIs       = tmp;
            }
            else
            {
                ret._attachmentFSIs       = null;
            }
            ret._vcardVisibility          = this._vcardVisibility;                   
                     
            ret._attachmentGuids          = this._attachmentGuids;     
            ret._backupRootFSI            = this._backupRootFSI;       
            ret._embossTextVisibility     = this._embossTextVisibility;
            ret._flags                    = this._flags;               
            ret._groupID                  = this._groupID;             
            ret._imageMargin              = this._imageMargin;         
            ret._imageVisibility          = this._imageVisibility;     
            ret._date                     = this._date;                
            ret._contactAddress           = this._contactAddress;      
            ret._contactName              = this._contactName;         
            ret._isIMessage               = this._isIMessage;          
            ret._madridAccount            = this._madridAccount;       
            ret._madridFlags              = this._madridFlags;         
            ret._madridHandle             = this._madridHandle;        
            ret._madridRoomName           = this._madridRoomName;      
            // Copies the resolved Message text, with pieces already read and the replacement
            // character removed, not the raw field.
            if(cloneMessage)
            {
                ret._message              = this.Message;              
            }
            else
            {
                // cleared message but we dont want to show
                ret._msgOverride = true;
            }
            ret._myPhoneNumber            = this._myPhoneNumber;       
            ret._pieces                   = this._pieces;              
            ret._recipients               = this._recipients;          
            ret._rowID                    = this._rowID;               
            ret._textVisibility           = this._textVisibility;      
            ret._UIFlags                  = this._UIFlags;             
            ret._SmsDbType                = this._SmsDbType;
            ret._is_from_me               = this._is_from_me;
            ret._useIMessageDateFormatAnyways = this._useIMessageDateFormatAnyways;

            return ret;
        }

        /// <summary>
        /// Sent messages always give "Me". A received message gives the owner name with the address
        /// in parentheses, or the address alone, or "(Unknown)" when neither is there.
        /// </summary>
        public string SenderNameForExporting
        {
            get
            {
                string retSender = null;
                if (this.OwnerIsSelf)
                {
                    retSender = "Me";
                }
                else
                {
                    if (!String.IsNullOrWhiteSpace(this.OwnerName))
                    {
                        // When no contact matches an SMS, OwnerName falls back to the address, so
                        // +15550100 becomes "+15550100 (+15550100)".
                        retSender = this.OwnerName;
                        if (!String.IsNullOrWhiteSpace(this._contactAddress))
                            retSender += " (" + this._contactAddress + ")";
                    }
                    else if (!String.IsNullOrWhiteSpace(this._contactAddress))
                    {
                        retSender = this._contactAddress;
                    }
                }

                if (retSender == null)
                    retSender = "(Unknown)";

                return retSender;
            }
        }

        /// <summary>
        /// Unknown formats return an empty string. Both formats end with the platform newline so
        /// callers can join the lines directly.
        /// </summary>
        public string ExportString(IESMSControl.IESMSExportFormat exportFormat)
        {
            string outTxt = "";
            if (exportFormat == IESMSControl.IESMSExportFormat.TXT)
            {
                DateTime d = this.DateTimeValue;
                d = d.ToLocalTime();
                // "F" is the culture's full date and long time pattern, bracketed as "[ ... ] ",
                // followed by the sender and three spaces after the colon.
                outTxt += "[ " + d.ToString("F") + " ] ";

                outTxt += this.SenderNameForExporting;

                outTxt += ":   ";

                if (!String.IsNullOrEmpty(this.Message))
                    outTxt += this.Message;

                outTxt += System.Environment.NewLine;
            }
            else if (exportFormat == IESMSControl.IESMSExportFormat.CSV)
            {
                string[] components = new string[4];
                DateTime d = this.DateTimeValue.ToLocalTime();
                // The CSV uses OwnerName and not SenderNameForExporting, so a sent row shows the
                // owner's own name or number rather than "Me". The fields are name, address, the
                // "G" general date and the text.
                components[0] = this.OwnerName;
                components[1] = this._contactAddress;
                components[2] = d.ToString("G");
                components[3] = this.Message;
                outTxt = IEBackupUtilities.SanitaryCSVLine(components) + System.Environment.NewLine;
            }

            return outTxt;
        }

		/// <summary>
		/// Null means "not computed yet". SplitMessage sets false on the parts it makes so that
		/// they are not split again.
		/// </summary>
		private bool? _isVeryLongMessage = null;
        /// <summary>
        /// The first read runs SplitVeryLongMessage, which also fills _veryLongMessageParts. Later
        /// reads reuse the result even if _message changes.
        /// </summary>
        public bool IsVeryLong
        {
            get
            {
                if (_isVeryLongMessage == null)
                    SplitVeryLongMessage();

                return _isVeryLongMessage.Value;
            }
        }
        private string[] _veryLongMessageParts = null;
        /// <summary>
        /// Null for any message that is not very long.
        /// </summary>
        public string[] VeryLongMessageParts
        {
            get
            {
                if(IsVeryLong)
                    return _veryLongMessageParts;
                else
                    return null;
            }
        }

        private void SplitVeryLongMessage()
        {
            // Reading Message here can fill or rewrite _message as a side effect.
            String txt = Message;

            // Text of 20 characters or fewer is never split, whatever line breaks it has.
            if (txt == null || txt.Length <= VeryLongLineMax)
            {
                this._isVeryLongMessage = false;
                return;
            }

            char[] spaces = new char[]{' ', '\t'};

            // The two-character pairs come first so that Split takes each of them as one break
            // rather than two separate ones.
            string[] newLines = new string[]{"\r\n", "\n\r", "\r", "\n"};

            // Empty entries are dropped, so blank lines disappear; each remaining line ends with a
            // line break in the joined parts.
            string[] sourceLines = txt.Split(newLines, StringSplitOptions.RemoveEmptyEntries);

            // Estimates display rows at 40 characters per row: each line counts length/40 + 1. For
            // example, three lines of 100 characters count 3 each, 9 in all, so they are not
            // split, while 25 short lines count 25 and are split.
            int count = 0;
            foreach (string s in sourceLines)
            {
                int newLineCount = s.Length / 40 + 1;
                count += newLineCount;
            }

            if (count < VeryLongLineMax)
            {
                this._isVeryLongMessage = false;
                return;
            }

            List<string> mipLines = new List<string>();
            foreach (string s in sourceLines)
            {
                int curPos = 0;
                // LastIndexOfAny searches backward from curPos, so any match is at or before
                // curPos. The fixed cut below is therefore always used: each piece is exactly 80
                // characters, even in the middle of a word. A 200-character line gives pieces at
                // 0–79 and 80–159, with the 40-character remainder handled below.
                for (; curPos + VeryLongCharPerLineMax < s.Length;)
                {
                    int index = s.LastIndexOfAny(spaces, curPos);

                    if (index <= curPos)
                    {
                        index = curPos + VeryLongCharPerLineMax;
                        if (index > s.Length)
                            index = s.Length;
                    }

                    string sub = s.Substring(curPos, index - curPos);
                    mipLines.Add(sub);
                    curPos = index;
                }

                // The remainder is at most 80 characters and ends the source line. A source line of
                // 80 characters or fewer goes through here whole.
                if (curPos < s.Length)
                    mipLines.Add(s.Substring(curPos, s.Length - curPos) + "\n");
            }

            // Groups cut lines 20 at a time. For example, 45 cut lines give three parts of 20, 20
            // and 5 lines; the pieces of one source line join up again, and a part's last line
            // break is dropped.
            List<string> multiParts = new List<string>();
            for (int i = 0; i < mipLines.Count; )
            {
                int length = VeryLongLineMax;
                if (i + length > mipLines.Count)
                    length = mipLines.Count - i;

                List<string> strings = mipLines.GetRange(i, length);
                string concatenatedString = "";
                foreach (string s in strings)
                    concatenatedString += s;

                multiParts.Add(concatenatedString.TrimEnd('\n'));

                i += length;
            }
            this._veryLongMessageParts = multiParts.ToArray();
            this._isVeryLongMessage = true;
        }

        /// <summary>
        /// When no person matches, GetOwnerXImage returns null, so the cache stays empty and each
        /// read repeats the lookup.
        /// </summary>
        public XImage PDFContactImage
        {
            get { if (_PDFContactImage == null) _PDFContactImage = GetOwnerXImage(); return _PDFContactImage; }
            set { _PDFContactImage = value; }
        }

        public bool ShouldSplitMessage()
        {
            // Counts the text as one part and each attachment as another. For example, text with
            // one attachment gives 2, which means split; a single attachment with no text gives 1
            // and is split only if the text is very long.
            int parts = 0;
            if (this.Message != null && this.Message.Length > 0)
                ++parts;
            if (this._attachmentFSIs != null && this._attachmentFSIs.Count > 0)
                parts += this._attachmentFSIs.Count;

            if (parts > 1)
                return true;

            // Also reads IsVeryLong, which runs and caches the line-splitting work.
            if (this.IsVeryLong)
                return true;

            return false;
        }

        /// <summary>
        /// Returns this item itself when no split is needed. Otherwise it returns new items in this
        /// order: text parts (or the whole text), then one item per attachment. Each new item is
        /// built by CopyBasics, so _pieces and _attachmentGuids are not carried over.
        /// </summary>
        public IESMSMessageItem[] SplitMessage()
        {
            if (!ShouldSplitMessage())
                return new IESMSMessageItem[] { this };

            List<IESMSMessageItem> retList = new List<IESMSMessageItem>();
            // A very long message is replaced by its parts alone, so the whole text is not added
            // as well.
            if (this.IsVeryLong)
            {
                foreach (string str in this.VeryLongMessageParts)
                {
                    IESMSMessageItem msg = this.CopyBasics();
                    msg._message = str;
                    msg._isVeryLongMessage = false; // otherwise it will immediately split it and we'll be in a loop
                    retList.Add(msg);
                }
            }
            else if (this.Message != null && this.Message.Length > 0)
            {
                IESMSMessageItem msg = this.CopyBasics();
                // Copies the resolved Message, so piece text and vCard rewrites carry over as
                // plain text.
                msg._message = this.Message;
                retList.Add(msg);
            }

            // atms sent as separate messages.
            if (this._attachmentFSIs != null)
            {
                foreach (IEFileSystemItem fsi in this._attachmentFSIs)
                {
                    IESMSMessageItem msg = this.CopyBasics();
                    // The copy made by CopyBasics starts with a new empty list from the field
                    // initializer, so Clear here never touches this item's list.
                    if (msg._attachmentFSIs == null)
                        msg._attachmentFSIs = new List<IEFileSystemItem>();
                    else
                        msg._attachmentFSIs.Clear();
                    msg._attachmentFSIs.Add(fsi);
                    retList.Add(msg);
                }
            }

            return retList.ToArray();
        }

        /// <summary>
        /// A shallow copy of the identity, flag and date fields. _pieces, _message,
        /// _attachmentGuids and the visibilities other than image are left at their defaults.
        /// Copying _flags keeps OwnerIsSelf on the copy equal to this item's value for non-IOS6
        /// rows with MadridFlags of 0.
        /// </summary>
        private IESMSMessageItem CopyBasics()
        {
            // The object initializer runs after the constructor and the field initializers. The
            // copy therefore has new empty attachment and GUID lists, a null very-long cache,
            // _msgOverride false, vCard visibility Collapsed, and text and emboss visibility at
            // Visible, the default value of the enum.
            return new IESMSMessageItem(this._backupRootFSI)
            {
                _contactAddress = this._contactAddress,
                _contactName = this._contactName,
                _date = this._date,
                _dateTimeValue = this._dateTimeValue,
                _flags = this._flags,
                _groupID = this._groupID,
                _imageMargin = this._imageMargin,
                _imageVisibility = this._imageVisibility,
                _is_from_me = this._is_from_me,
                _isIMessage = this._isIMessage,
                _madridAccount = this._madridAccount,
                _madridFlags = this._madridFlags,
                _madridHandle = this._madridHandle,
                _madridRoomName = this._madridRoomName,
                _myPhoneNumber = this._myPhoneNumber,
                _recipients = this._recipients,
                _rowID = this._rowID,
                _SmsDbType = this._SmsDbType,
                _UIFlags = this._UIFlags,
                _useIMessageDateFormatAnyways = this._useIMessageDateFormatAnyways,
            };
        }
        #endregion //Public Interface
    }


}
