/*
 * Holds one contact record read from an address book database and turns it into display strings,
 * images and vCard 3.0 text. The name parts are joined into a full name. DisplayName and sortName
 * fall back from that name to the organization and then to a chosen phone number. Choosing the
 * phone number and writing vCard type parameters both look up each multi-value's label index in
 * the parent database's label tables, so the parent must be set before either is used.
 * parseVCardText builds the card line by line, handing each multi-value to parseVCardProperty and
 * addresses on to mvPropertyAddressTextAndLabel. vCardAsFilePath and ExportVCardToDirectory write
 * that text to a .vcf file.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using PdfSharp;
using PdfSharp.Pdf;
using PdfSharp.Drawing;
using Selmelin;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Address_Book
{
    public partial class ABPerson
    {
        public String _firstName = "";
        public String _lastName = "";
        public String _middleName = "";
        public String _organization = "";
        public String _department = "";
        /// <summary>
        /// Phones, emails, URLs and addresses. Each entry's label and propertyValue drive both
        /// displayPhoneNumber and the vCard property lines.
        /// </summary>
        public List<ABMultiValue> _multiValue = new List<ABMultiValue>();
        public String _note = "";
        /// <summary>
        /// _image is what the UI shows. _imageBytes holds the raw encoded picture, which PDFImage
        /// decodes again and parseVCardText base64-encodes into the PHOTO line.
        /// </summary>
        public ImageSource _image;
        public Byte[] _imageBytes;
        public UInt32 _kind;

        public String _prefix = "";
        public String _suffix = "";
        public String _jobTitle = "";
        public String _nickName = "";

        public String _creationDate = "";
        public String _modifiedDate = "";

        /// <summary>
        /// Left at default(DateTime) when the contact has no birthday. Birthday maps that to null,
        /// and parseVCardText skips it by its zero ticks.
        /// </summary>
        public DateTime _birthday;

        /// <summary>
        /// Record ID passed to the parent's ImageWithRecordID when no image bytes are held on the
        /// person.
        /// </summary>
        public UInt32 ID;

        /// <summary>
        /// Supplies the multi-value and entry label tables and the image lookup. It is set once in
        /// the constructor and read by the phone choice and the vCard code.
        /// </summary>
        public readonly IEAddressBookDatabase _parentAddressBookDatabase;
        public IEAddressBookDatabase ParentAddressBookDatabase => _parentAddressBookDatabase;

        ImageSource _pdfImage;          // ~120 x 120 image, created on-demand in PDFImage accessor
        public PdfSharp.Drawing.XImage PDFContactImage;     // cached gfx for PDF creation

        public ABPerson(IEAddressBookDatabase parentAddressBookDatabase)
        {
            _parentAddressBookDatabase = parentAddressBookDatabase;
        }

        /// <summary>
        /// Uses the same fallback order as DisplayName: full name, then organization, then the
        /// preferred phone number. The result is "" when none of the three is set.
        /// </summary>
        public String sortName()
        {
            String name = this.Name;
            if (!string.IsNullOrEmpty(name))
            {
                return name;
            }
            if (!string.IsNullOrEmpty(this._organization))
            {
                return this._organization;
            }
            return this.PhoneNumber;
        }

        public String DisplayName
        {
            get
            {
                if (!string.IsNullOrEmpty(this.Name))
                {
                    return this.Name;
                }
                if (!string.IsNullOrEmpty(this._organization))
                {
                    return this._organization;
                }
                return this.PhoneNumber;
            }
        }

        /// <summary>
        /// Joins prefix, first, middle, last and suffix with single spaces and skips empty parts,
        /// so no leading or doubled spaces appear. For example, prefix "Dr", first "Ann" and last
        /// "Lee" give "Dr Ann Lee". The result is "" when every part is empty.
        /// </summary>
        public String Name
        {
            get
            {
                String str = "";
                if (!String.IsNullOrEmpty(this._prefix))
                    str += this._prefix;
                if (!String.IsNullOrEmpty(this._firstName))
                {
                    if (!String.IsNullOrEmpty(str))
                        str += " ";
                    str += this._firstName;
                }
                if (!String.IsNullOrEmpty(this._middleName))
                {
                    if (!String.IsNullOrEmpty(str))
                        str += " ";
                    str += this._middleName;
                }
                if (!String.IsNullOrEmpty(this._lastName))
                {
                    if (!String.IsNullOrEmpty(str))
                        str += " ";
                    str += this._lastName;
                }
                if (!String.IsNullOrEmpty(this._suffix))
                {
                    if (!String.IsNullOrEmpty(str))
                        str += " ";
                    str += this._suffix;
                }
                return str;
            }
        }

        // secondary/tertiary line for the list view
        public String ListViewSubLine1
        {
            get
            {
                if (!string.IsNullOrEmpty(this.Organization))
                    return (this.Organization);
                return this.PhoneNumber;
            }
        }

        public String ListViewSubLine2
        {
            get
            {
                if (!string.IsNullOrEmpty(this.Organization))
                    return this.PhoneNumber;

                return "";
            }
        }

        public String PhoneNumber
        {
            get { return displayPhoneNumber(); }
        }

        public String FirstName
        {
            get { return _firstName; }
        }

        public String MiddleName
        {
            get { return _middleName; }
        }

        public String LastName
        {
            get { return _lastName; }
        }

        public String JobTitle
        {
            get { return _jobTitle; }
        }

        public String NickName
        {
            get { return _nickName; }
        }

        public String Organization
        {
            get { return _organization; }
        }

        public String Department
        {
            get { return _department; }
        }

        public String Note
        {
            get { return _note; }
        }

        public String CreationDate
        {
            get { return _creationDate; }
        }

        public String ModificationDate
        {
            get { return _modifiedDate; }
        }

        public DateTime? Birthday
        {
            get
            {
                // An unset DateTime equals MinValue, and that is shown as no date rather than a
                // year-1 date.
                if (_birthday.Equals(DateTime.MinValue))
                    return null;
                else
                    return _birthday;
            }
        }

        /// <summary>
        /// Falls back to the bundled generic user icon when no picture was loaded. A new
        /// BitmapImage is created on each such read.
        /// </summary>
        public ImageSource Image
        {
            get
            {
                if (_image == null)
                {
                    return (new BitmapImage(new Uri("pack://application:,,,/Images/Address Book Icons/GenericUser.png")));
                }

                // normal working case
                return (_image);
            }
        }

        /// <summary>
        /// Decodes the stored bytes once and caches the result until ClearPDFImage.
        /// BitmapCacheOption.OnLoad reads the whole stream when the frame is created, so the
        /// MemoryStream is not needed afterwards. Both _image and _imageBytes must be set;
        /// otherwise the generic icon is cached instead.
        /// </summary>
        public ImageSource PDFImage
        {
            get
            {
                if (_pdfImage == null)
                {
                    if (_image != null && _imageBytes != null)
                    {
                        _pdfImage = BitmapFrame.Create(new MemoryStream(_imageBytes, 0, _imageBytes.Length),
                                                    BitmapCreateOptions.None,
                                                    BitmapCacheOption.OnLoad);
                    }
                    else
                    {
                        _pdfImage = new BitmapImage(new Uri("pack://application:,,,/Images/Address Book Icons/GenericUser.png"));
                    }
                }

                // normal working case
                return (_pdfImage);
            }
        }

        /// <summary>
        /// Drops the cached PDF image, so the next PDFImage read decodes the bytes or loads the
        /// icon again.
        /// </summary>
        public void ClearPDFImage()
        {
            _pdfImage = null;
        }

        public object Description
        {
            get { return null; }
        }

        private String RichDescriptionString
        {
            get
            {
                StringBuilder result = new StringBuilder();
                result.AppendLine();
                result.AppendLine(displayPhoneNumber());
                return result.ToString();
            }
        }

        /// <summary>
        /// Picks the single-valued entry whose label ranks highest: iPhone 10, mobile 9, work 8,
        /// home 7, MobileMe 6 and other 5. Any other label ranks 0, so it is never chosen. Only a
        /// strictly higher rank replaces the current pick, so a tie keeps the first entry seen. For
        /// example, a home number followed by a mobile number yields the mobile number, while a
        /// contact with only custom-labelled numbers yields "".
        /// </summary>
        public String displayPhoneNumber()
        {
            int key = 0;
            String phoneNumber = "";

            foreach (ABMultiValue mV in _multiValue)
            {
                // Entries with sub-entries, such as addresses, are skipped. Label 0 means the
                // entry has no label, and the upper bound keeps the lookup within the parent's
                // label table.
                if (mV.multiEntries == null && mV.label != 0 && mV.label <= _parentAddressBookDatabase.multiValueLabels.Count)
                {
                    String lowerCaseValue = _parentAddressBookDatabase.multiValueLabels[mV.label];
                    int lbl = 0;
                    switch (lowerCaseValue.ToLower())
                    {
                        case "iphone":
                            lbl = 10;  // top priority phone number for display
                            break;
                        case "mobile":
                            lbl = 9;
                            break;
                        case "work":
                            lbl = 8;
                            break;
                        case "home":
                            lbl = 7;
                            break;
                        case "mobileme":
                            lbl = 6;
                            break;
                        case "other":
                            lbl = 5;
                            break;
                    }

                    if (lbl > key)
                    {
                        key = lbl;
                        phoneNumber = (String)mV.value;
                    }
                }
            }

            return (phoneNumber);
        }

        /// <summary>
        /// Builds the card with CRLF line ends. It writes N with five semicolon-separated parts in
        /// last;first;middle;prefix;suffix order and FN from Name. Then come the optional ORG,
        /// TITLE, NOTE and BDAY lines, one line per supported multi-value, and a PHOTO line when
        /// image bytes are found.
        /// </summary>
        public String parseVCardText()
        {
            String rc = "BEGIN:VCARD\r\n";
            rc += "VERSION:3.0\r\n";

            // FN & N are required
            rc = rc + "N:" + _lastName + ";" + _firstName + ";" + _middleName + ";" + _prefix + ";" + _suffix + "\r\n";

            rc = rc + "FN:" + Name + "\r\n";

            if (_organization != null && !string.IsNullOrEmpty(_organization))
                rc = rc + "ORG:" + _organization + "\r\n";

            // TITLE and NOTE are written whenever the field is non-null, so an empty job title
            // still produces a bare "TITLE:" line.
            if (_jobTitle != null)
                rc = rc + "TITLE:" + _jobTitle + "\r\n";

            if (_note != null)
                rc = rc + "NOTE:" + EscapeLineBreaks(_note) + "\r\n";     // encoding below in file save as text

            // Zero ticks means the birthday was never set. The date is passed through ToLocalTime
            // before only its yyyy-MM-dd part is written.
            if (_birthday.Ticks != 0)
                rc = rc + "BDAY;value=date:" + _birthday.ToLocalTime().ToString("yyyy-MM-dd") + "\r\n";

            // dump mvs
            foreach (ABMultiValue _mv in _multiValue)
            {
                rc = rc + parseVCardProperty(_mv);
            }

            // The newer reader keeps no image bytes on the person: its picture is read from the images database.
            var imageBytes = _imageBytes;
            // Any exception from the image lookup is swallowed, so the card is still produced,
            // just without PHOTO. The null-conditional also covers a person with no parent
            // database.
            try { imageBytes = imageBytes ?? _parentAddressBookDatabase?.ImageWithRecordID(ID, false); } catch (Exception) { }
            if (imageBytes != null)
                rc = rc + "PHOTO;BASE64:" + Convert.ToBase64String(imageBytes) + "\r\n";

            rc = rc + "END:VCARD\r\n";

            return rc;
        }

        /// <summary>
        /// Turns line breaks into the two characters backslash and n, as vCard text values require.
        /// When the text contains any CRLF, only CRLF pairs are replaced; otherwise each lone LF is
        /// replaced. For example, "a\nb" becomes "a\\nb".
        /// </summary>
        private String EscapeLineBreaks(String propValue)
        {
            // escape line breaks - handling all variations created by various iPhone software revisions
            String str = propValue;

            if (str.Contains("\r\n"))
            {
                str = str.Replace("\r\n", "\\n");
            }
            else if (str.Contains("\n"))
            {
                str = str.Replace("\n", "\\n");
            }

            return str;
        }

        /// <summary>
        /// Maps the multi-value's property code to a vCard property name: 3 gives TEL, 4 gives
        /// EMAIL, 5 gives ADR and 22 gives URL. Any other code returns "", so the entry is left out
        /// of the card. A single value is written after the colon as it is, and an address with
        /// sub-entries is expanded into ADR and LABEL text.
        /// </summary>
        private String parseVCardProperty(ABMultiValue mv)
        {
            string rc = "";

            switch (mv.propertyValue)
            {
                case 4:     // email
                    rc = rc + "EMAIL;type=INTERNET";
                    break;
                case 3:     // phone
                    rc = rc + "TEL";
                    break;
                case 22:    // URL
                    rc = rc + "URL";
                    break;
                case 5:     // address
                    rc = rc + "ADR";
                    break;

                default:
                    return "";      // not valid prop
            }

            rc = rc + mvPropertyLabelHeader(mv) + ":";

            if (mv.multiEntries == null)
            {
                rc = rc + mv.value;
            }
            else if (mv.propertyValue == 5)
            {
                // multientries (address & label)   // we only encode an address as it gets dumped with multientries
                rc = rc + mvPropertyAddressTextAndLabel(mv);
            }

            // escape any linefeeds for vCard dump
            rc = EscapeLineBreaks(rc);

            // end this line
            rc += "\r\n";

            return rc;
        }

        /// <summary>
        /// Builds the type parameters that follow a property name. For example, a phone labelled
        /// "mobile" with identifier 0 gives ";type=CELL;type=VOICE;type=PREF". When the label is 0
        /// or outside the table, nothing is added, not even VOICE or PREF. Labels other than work,
        /// home, mobile and iPhone add no type of their own.
        /// </summary>
        private String mvPropertyLabelHeader(ABMultiValue mv)
        {
            String rc = "";

            if ((mv.label != 0) && (mv.label <= _parentAddressBookDatabase.multiValueLabels.Count))
            {
                // The label is upper-cased so the comparisons below match whatever case the
                // database stored.
                String lblStr = _parentAddressBookDatabase.multiValueLabels[mv.label].ToUpper();

                if (lblStr == "WORK" || lblStr == "HOME")
                    rc = rc + ";type=" + lblStr;
                else if (lblStr == "MOBILE" || lblStr == "IPHONE")  // unique
                    rc = rc + ";type=CELL";

                if (mv.propertyValue == 3)
                    rc = rc + ";type=VOICE";

                if (mv.identifier == 0)     // arbitrarilly select first phone/email of this type to be preferred
                    rc = rc + ";type=PREF";
            }

            return rc;
        }

        /// <summary>
        /// Returns the ADR value, a CRLF and then a whole LABEL line with its own parameters, so
        /// the caller's one ADR line becomes two vCard lines. Sub-entries are matched by their
        /// upper-cased label name. Unknown labels are ignored, and a repeated label keeps its last
        /// value.
        /// </summary>
        private String mvPropertyAddressTextAndLabel(ABMultiValue mv)
        {
            // for exact parse/dump reproduction, need to support all ADR subfields - see vCard Specification

            String address1 = "";
            String locality = "";
            String streetAddress = "";
            String country = "";
            String state = "";
            String pobox = "";
            String extendedAddress = "";

            foreach (ABMultiValueEntry _mVE in mv.multiEntries)
            {
                // Each sub-entry key indexes the parent database's entry-label table.
                String _mValueEntryLabel = _parentAddressBookDatabase.multiValueEntryLabels[_mVE.key].ToUpper();

                switch (_mValueEntryLabel)
                {
                    case "COUNTRY":
                        country = (string)_mVE.value;
                        break;
                    case "STREET":
                        streetAddress = (string)_mVE.value;
                        break;
                    case "ZIP":
                        pobox = (string)_mVE.value;
                        break;
                    case "CITY":
                        locality = (string)_mVE.value;
                        break;
                    case "STATE":
                        state = (string)_mVE.value;
                        break;
                }
            }

            String rc = "";     // clear label for this record

            UTF8Encoding encoding = new UTF8Encoding();
            
            // Follows the ADR field order: PO box, extended, street, locality, region, postal
            // code, country. The ZIP value held in pobox fills the postal-code slot. For example,
            // street "1 Main St", city "Springfield", state "IL", ZIP "62701" and country "USA"
            // give ";;1 Main St;Springfield;IL;62701;USA".
            rc = rc + address1 + ";" + extendedAddress + ";" + streetAddress + ";" + locality + ";" + state + ";" + pobox + ";" + country;
            // QuotedPrintableEncode only swaps line-feed bytes for '.', so this UTF-8 round trip
            // keeps the text otherwise unchanged.
            rc = encoding.GetString(QuotedPrintableEncode(encoding.GetBytes(rc)));
            rc = rc + "\r\n";     // addl formatting for pseudo-standardized output of ADR adn LABEL tag mixing               

            // dump label, incl follow on if applicable
            rc = rc + "LABEL";

            rc = rc + mvPropertyLabelHeader(mv);

            // append encoding string
            rc += ";ENCODING=QUOTED-PRINTABLE";

            rc = rc + ":";

            if (!String.IsNullOrEmpty(address1))     // shouldn't be active
                rc = rc + encoding.GetString(QuotedPrintableEncode(encoding.GetBytes(address1))) + "=0D=0A=\r\n";

            if (!String.IsNullOrEmpty(extendedAddress))     // shouldn't be active
                rc = rc + encoding.GetString(QuotedPrintableEncode(encoding.GetBytes(extendedAddress))) + "=0D=0A=\r\n";

            // Each LABEL part ends with the literal "=0D=0A=" and a CRLF: an encoded line break
            // followed by a soft line break, so a decoding reader sees one line per address part.
            if (!String.IsNullOrEmpty(streetAddress))
                rc = rc + encoding.GetString(QuotedPrintableEncode(encoding.GetBytes(streetAddress))) + "=0D=0A=\r\n";

            // City, state and ZIP share one label line. For example, "Springfield," then " IL"
            // then " 62701" give "Springfield, IL 62701".
            if (!String.IsNullOrEmpty(locality))
                rc += encoding.GetString(QuotedPrintableEncode(encoding.GetBytes(locality + ","))); // comma special

            if (!String.IsNullOrEmpty(state))
                rc += encoding.GetString(QuotedPrintableEncode(encoding.GetBytes(" " + state)));

            if (!String.IsNullOrEmpty(pobox))
                rc = rc + encoding.GetString(QuotedPrintableEncode(encoding.GetBytes(" " + pobox))) + "=0D=0A=\r\n";

            // The country is appended last, without passing through QuotedPrintableEncode.
            if (!String.IsNullOrEmpty(country))
                rc = rc + country;

            rc = rc.Replace("=20", " ");  // need trailing/leading space mods correction

            return rc;
        }

        /// <summary>
        /// Copies the bytes and replaces each line feed (10) with a period (46). For example, the
        /// bytes of "a\nb" come back as "a.b". Every other byte is copied as it is.
        /// </summary>
        public static Byte[] QuotedPrintableEncode(byte[] data)
        {
            int lineCount = 0;
            MemoryStream newData = new MemoryStream();

            foreach (Byte ch in data)
            {
                if (lineCount > 75)
                {
                    lineCount = 0;
                }

                Byte newChar;
                if (ch == 10)    // replace line feeds
                    newChar = 46;   // EOL=.
                else
                    newChar = ch;

                newData.WriteByte(newChar);
                lineCount++;
            }

            return newData.ToArray();
        }

        public static Byte[] ToHex(byte byteValue)
        {
            return ToHex(new byte[] { byteValue });
        }

        public static Byte[] ToHex(byte[] data)
        {
            MemoryStream outputstr = new MemoryStream(data.Length * 2);

            foreach (byte b in data)
            {
                Byte[] newBytes = new Byte[2];
                outputstr.Write(newBytes, 0, 2);
            }

            return outputstr.ToArray();
        }

        /// <summary>
        /// Re-encodes the image as PNG and returns that as base64. The argument must be a
        /// BitmapImage for the as-cast to produce a frame source.
        /// </summary>
        public String imageToBase64String(ImageSource img)
        {
            Byte[] bytes;

            using (MemoryStream ms = new MemoryStream())
            {
                PngBitmapEncoder encoder = new PngBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(img as BitmapImage));
                encoder.Save(ms);
                bytes = ms.ToArray();
            }

            return Convert.ToBase64String(bytes);
        }

        /// <summary>
        /// Writes the card to a file in the user's temp folder and returns its path. If any step
        /// throws, it logs the exception to the console and returns null. A name left empty after
        /// invalid file-name characters are removed falls back to "Unnamed Contact".
        /// </summary>
        public String vCardAsFilePath()
        {
            try
            {
                String name = this.DisplayName;
                name = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(name);

                if (name == null || name.Length <= 0)
                    name = "Unnamed Contact";

                // The extension is appended, so "J. Smith" becomes "J. Smith.vcf".
                String filePath = Path.Combine(Path.GetTempPath(), name + ".vcf");
                filePath = MPUtilities.IncrementFilePathIfNeeded(filePath);

                string vCardString = this.parseVCardText();

                // This temp-file copy is written as UTF-16 (Encoding.Unicode), while the directory
                // export below uses UTF-8.
                File.WriteAllText(filePath, vCardString, Encoding.Unicode);
                return (filePath);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error parsing vcard:  " + ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// Names the file the same way as vCardAsFilePath, but in dirPath and as UTF-8. It returns
        /// false only when the write fails; exceptions from building the card or the path still
        /// reach the caller.
        /// </summary>
        public bool ExportVCardToDirectory(String dirPath)
        {
            string vCardString = parseVCardText();

            String name = this.DisplayName;
            name = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(name);

            if (name == null || name.Length <= 0)
                name = "Unnamed Contact";

            String filePath = Path.Combine(dirPath, name + ".vcf");
            filePath = MPUtilities.IncrementFilePathIfNeeded(filePath);

            try
            {
                File.WriteAllText(filePath, vCardString, Encoding.UTF8);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
