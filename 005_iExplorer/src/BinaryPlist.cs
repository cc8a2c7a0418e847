/*
 * Converts a binary property list held in memory into XML property-list text, and can pull a
 * nested path value out of one. Load copies the bytes and Parse checks the header, reads the
 * fixed-size trailer and fills the object offset table. ReadObject then walks the object graph
 * from the top object, moving the shared read cursor to each object's offset. It reports every
 * object through three callbacks: start an element, write inner text, end an element. ToXML plugs
 * in callbacks that drive an XmlTextWriter, while MDIGetPath plugs in callbacks that only watch
 * the text for a marker string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Web;
using System.Xml;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// One instance holds one loaded buffer and one parse result, and every read moves the single
    /// _read_ptr_offset cursor, so an instance can only run one walk at a time.
    /// </summary>
    public class BinaryPlist
    {
        #region bitconvert replacements

        /// <summary>
        /// Compare portions of two byte arrays.
        /// </summary>
        /// <param name="array1"></param>
        /// <param name="offset1"></param>
        /// <param name="array2"></param>
        /// <param name="offset2"></param>
        /// <param name="len"></param>
        /// <returns></returns>
        private bool CompareByteArray(byte[] array1, int offset1, byte[] array2, int offset2, int len)
        {
            
            // The length check runs first so the loop can never index past either array; a range
            // that is too short gives false rather than an exception.
            if ((array1.Length - offset1) < len || (array2.Length - offset2) < len)
                return false;

            for (int i = 0; i < len; i++)
            {
                if (array1[offset1 + i] != array2[offset2 + i])
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Compare two byte arrays.
        /// </summary>
        /// <param name="array1"></param>
        /// <param name="array2"></param>
        /// <param name="len"></param>
        /// <returns></returns>
        private bool CompareByteArray(byte[] array1,  byte[] array2, int len)
        {
            // Compares the first len bytes of both arrays, so it is only a prefix check.
            return CompareByteArray(array1, 0, array2, 0, len);
        }

        /// <summary>
        /// Read a byte from the input buffer.
        /// </summary>
        /// <param name="var"></param>
        private void Get(out byte var)
        {
            // There is no bounds check here, so reading past the end throws
            // IndexOutOfRangeException; during Parse, Load's catch turns that into a false return.
            var = _file_cont[_read_ptr_offset];
            _read_ptr_offset++;
        }

        /// <summary>
        /// Read an UInt64 from the input buffer.
        /// </summary>
        /// <param name="var"></param>
        private void Get(out UInt64 var)
        {
            
            // Check to see if this computer is little endian (Intel x86)
            if (BitConverter.IsLittleEndian)
            {
                // On a little-endian host the value is built by hand so the file's big-endian
                // bytes land in the right order: the first byte is shifted left by 56 bits and the
                // eighth by 0.
                var = 0;
                for (int i = 0; i < 8; i++)
                {
                    byte b = _file_cont[_read_ptr_offset];
                    var = (var | (((UInt64)b) << ((64 - 8) - (i * 8))));
                    _read_ptr_offset++;
                }
            }
            else
            {
                // On a big-endian host the byte order already matches the host, so BitConverter
                // can read the eight bytes directly.
                var = BitConverter.ToUInt64(_file_cont, _read_ptr_offset);
                _read_ptr_offset += 8;
            }
            
        }

        /// <summary>
        /// Read a double from the input buffer.
        /// </summary>
        /// <param name="var"></param>
        private void Get(out double var)
        {
            // Reads eight big-endian bytes as an integer and reinterprets the bits as a double, so
            // no numeric conversion takes place.
            var = BitConverter.Int64BitsToDouble((Int64)GetVariableLenValue(8));
        }

        /// <summary>
        /// Read a float from the input buffer.
        /// </summary>
        /// <param name="var"></param>
        private void Get(out float var)
        {
            if (BitConverter.IsLittleEndian)
            {
                // The four bytes are stored in reverse (3, 2, 1, 0) so that BitConverter on a
                // little-endian host sees the big-endian file value in host order.
                byte[] bytes = new byte[sizeof(float)];
                Get(out bytes[3]);
                Get(out bytes[2]);
                Get(out bytes[1]);
                Get(out bytes[0]);
                var = BitConverter.ToSingle(bytes, 0);
            }
            else
            {
                var = BitConverter.ToSingle(_file_cont, _read_ptr_offset);
                _read_ptr_offset += sizeof(float);
            }
        }

        /// <summary>
        /// Read variable length bytes from input buffer.
        /// </summary>
        /// <param name="var"></param>
        /// <param name="len"></param>
        private void Get(out byte[] var, int len)
        {
            // Rejects a negative length and any length that would run past the end of the buffer
            // before allocating, so a corrupt length cannot cause a huge allocation.
            if (len < 0 || len > _file_cont.Length - _read_ptr_offset)
                throw new Exception("data length out of range");
            var = new byte[len];
            Buffer.BlockCopy(_file_cont, _read_ptr_offset, var, 0, len);
            _read_ptr_offset += len;
        }

        /// <summary>
        /// Get variable length value form input buffer.
        /// </summary>
        /// <param name="int_size"></param>
        /// <returns></returns>
        private UInt64 GetVariableLenValue(int int_size)
        {
            byte var;
            UInt64 r = 0;
            for (int i = 0; i < int_size; i++)
            {
                UInt64 v;
                Get(out var);
                v = var;
                // Assembles int_size bytes most-significant first; for example, with int_size 2
                // and bytes 0x01 0x02 the result is 0x01 shifted left 8 OR 0x02, which is 258.
                r = r | (v << ((int_size - 1 - i) * 8));
            }
            return r;
        }
        #endregion

        /// <summary>
        /// Parse compares these bytes against the very start of the buffer and rejects any buffer
        /// whose first bytes differ.
        /// </summary>
        private static byte[] _magic = new byte[] { 0x62, 0x70, 0x6C, 0x69, 0x73, 0x74 };
        /// <summary>
        /// Parse expects these bytes immediately after the magic bytes.
        /// </summary>
        private static byte[] _format = new byte[] {0x30, 0x30};
        /// <summary>
        /// Trailer layout as read by Parse: offset-int size (1 byte), ref size (1), object count
        /// (8), top object index (8) and offset table position (8), which gives 26 bytes.
        /// </summary>
        private const int _trailer_size = 26;

        /// <summary>
        /// High-nibble type markers and low-byte singleton values; ReadObject compares against
        /// these same values written as literals.
        /// </summary>
        private const byte kTagSimple = 0x00;
        private const byte kTagInt = 0x10;
        private const byte kTagReal = 0x20;
        private const byte kTagDate = 0x30;
        private const byte kTagData = 0x40;
        private const byte kTagASCIIString = 0x50;
        private const byte kTagUnicodeString = 0x60;
        private const byte kTagUID = 0x80;
        private const byte kTagArray = 0xa0;
        private const byte kTagDictionary = 0xd0;
        private const byte kValueNull = 0x00;
        private const byte kValueFalse = 0x08;
        private const byte kValueTrue = 0x09;
        private const byte kValueFiller = 0x0f;

        /// <summary>
        /// The whole input; null after a failed Load, which makes ToXML refuse to run.
        /// </summary>
        private byte[] _file_cont;
        /// <summary>
        /// The single read cursor shared by every Get overload; ReadObject moves it to each
        /// object's offset.
        /// </summary>
        private int _read_ptr_offset;

        /// <summary>
        /// Byte width of each entry in the offset table, 1 to 8 after Parse's validation.
        /// </summary>
        private byte _offsetIntSize;
        /// <summary>
        /// Byte width of each object reference inside arrays and dictionaries, also kept within 1
        /// to 8.
        /// </summary>
        private byte _offsetRefSize;
        private UInt64 _numObjects;
        /// <summary>
        /// Index into _tableOffset of the root object, where both ToXML and MDIGetPath start their
        /// walks.
        /// </summary>
        private UInt64 _topObject;
        private UInt64 _offsetTableOffset;

        /// <summary>
        /// File position of each object, indexed by object number; every entry is checked to lie
        /// before the trailer.
        /// </summary>
        private List<UInt64> _tableOffset;
        /// <summary>
        /// Objects currently on the recursion stack, used to detect a reference cycle that would
        /// otherwise recurse without end.
        /// </summary>
        private HashSet<int> _objectsInProgress = new HashSet<int>();

        /// <summary>
        /// Used by the xml_* callbacks, so ToXML has to assign it before it starts ReadObject.
        /// </summary>
        private XmlTextWriter writter;

        /// <summary>
        /// Constructor.
        /// </summary>
        public BinaryPlist()
        {
            // The mdi_* fields start cleared so that MDIGetPath's callbacks begin by looking for
            // their marker text.
            _read_ptr_offset = 0;

            mdi_is_metadata = false;
            mdi_data = null;
            mdi_is_path = false;
            mdi_path = null;
        }

        /// <summary>
        /// Parse the input buffer.
        /// </summary>
        private void Parse()
        {
            // The smallest buffer accepted is 6 magic bytes, plus 2 format bytes, plus the 26-byte
            // trailer, which is 34 bytes.
            if (_file_cont.Length < _magic.Length + _format.Length + _trailer_size)
                throw new Exception();

            // Are the magic number and file format correct?
            if (!CompareByteArray(_file_cont, _magic, _magic.Length))
                throw new Exception();

            if (!CompareByteArray(_file_cont, _magic.Length, _format, 0, _format.Length))
                throw new Exception();

            // Read the trailer.  The trailer starts 26 bytes from the end of the file.
            _read_ptr_offset = _file_cont.Length - _trailer_size;
            // The trailer fields are read in file order; the three 8-byte values go through the
            // big-endian UInt64 reader.
            Get(out _offsetIntSize);
            Get(out _offsetRefSize);
            Get(out _numObjects);
            Get(out _topObject);
            Get(out _offsetTableOffset);

            int trailerStart = _file_cont.Length - _trailer_size;
            // A width of 0 or over 8 would make GetVariableLenValue read nothing or overflow a
            // UInt64 shift.
            if (_offsetIntSize < 1 || _offsetIntSize > 8 || _offsetRefSize < 1 || _offsetRefSize > 8)
                throw new Exception("invalid trailer");
            // The table has to fit between its start and the trailer; for example, with the
            // trailer at 100, the table at 80 and 2-byte entries, at most (100 - 80) / 2 = 10
            // objects are allowed.
            if (_offsetTableOffset > (UInt64)trailerStart || _numObjects > ((UInt64)trailerStart - _offsetTableOffset) / _offsetIntSize)
                throw new Exception("invalid offset table");
            // A top index equal to or above the count would point outside _tableOffset.
            if (_topObject >= _numObjects)
                throw new Exception("invalid top object");

            // Read the offset table.
            _tableOffset = new List<UInt64>((int)_numObjects);
            _read_ptr_offset = (int)_offsetTableOffset;
            // Cleared here because an exception thrown in an earlier walk can leave entries
            // behind.
            _objectsInProgress.Clear();

            for (UInt64 i = 0; i < _numObjects; i++)
            {
                // Each entry is a big-endian integer _offsetIntSize bytes wide.
                UInt64 objOffset = GetVariableLenValue(_offsetIntSize);
                // An offset inside or after the trailer cannot start a valid object, so it is
                // rejected at load time rather than during the walk.
                if (objOffset >= (UInt64)trailerStart)
                    throw new Exception("object offset out of range");
                _tableOffset.Add(objOffset);
            }
        }

        /// <summary>
        /// Number of bytes left in the input buffer after the read pointer.
        /// </summary>
        /// <returns></returns>
        private UInt64 RemainingBytes()
        {
            // Math.Max stops the subtraction from going negative if the cursor has moved past the
            // end, which would otherwise wrap to a huge unsigned value.
            return (UInt64)Math.Max(0, _file_cont.Length - _read_ptr_offset);
        }

        /// <summary>
        /// Load the binary plist with the given file name.
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public bool Load(string filename)
        {
            // Any read or parse failure, including a missing file, gives false instead of an
            // exception.
            try
            {
                _file_cont = File.ReadAllBytes(filename);
                Parse();
                return true;
            }
            catch
            {
                // Clearing the buffer makes a later ToXML throw its "No binary plist file loaded"
                // exception instead of working on partial state.
                _file_cont = null;
                return false;
            }
        }

        /// <summary>
        /// Load the binary plist from the given input buffer.
        /// 
        /// </summary>
        /// <param name="buffer"></param>
        /// <returns></returns>
        public bool Load(byte[] buffer)
        {
            try
            {
                // The bytes are copied, so later changes to the caller's array do not affect this
                // instance. A null buffer throws inside the try block and so returns false.
                _file_cont = new byte[buffer.Length];
                Buffer.BlockCopy(buffer, 0, _file_cont, 0, buffer.Length);
                Parse();
                return true;
            }
            catch
            {
                _file_cont = null;
                return false;
            }
        }
        
        /// <summary>
        /// Get length.
        /// </summary>
        /// <param name="n"></param>
        /// <returns></returns>
        private UInt64 GetLength(byte n)
        {
            // A low nibble of 0xf means the real length follows as an integer object; for example,
            // the bytes 0x10 0x14 give tag 0x10 and count 0, so 1 << 0 = 1 byte is read, and the
            // length is 0x14, which is 20.
            if (n == 0xf)
            {
                byte next_n;
                Get(out next_n);
                byte tag = (byte)(next_n & 0xf0);
                byte count = (byte)(next_n & 0x0f);
                int int_size = 1 << count;
                if (tag == 0x10)
                {
                    return GetVariableLenValue(int_size);
                }
                else
                {
                    throw new Exception("variable sized object with no length definition");
                }
            }
            // Otherwise the low nibble itself is the length, 0 to 14.
            return n;
        }

        /// <summary>
        /// Get binary data.
        /// </summary>
        /// <param name="n"></param>
        /// <param name="el_size"></param>
        /// <returns></returns>
        private byte[] GetByteData(byte n, int el_size)
        {
            UInt64 len = GetLength(n);
            // The division keeps len * el_size from overflowing and from going past the end of the
            // buffer; for UTF-16 text each element is 2 bytes.
            if (len > RemainingBytes() / (UInt64)el_size)
                throw new Exception("data length out of range");
            byte[] data;
            Get(out data, (int)len * el_size);
            // Swapping each byte pair converts big-endian UTF-16 into the little-endian order that
            // Encoding.Unicode expects, so 0x00 0x41 becomes 0x41 0x00.
            if (el_size == 2 && BitConverter.IsLittleEndian)
            {
                for (int i = 0; i < data.Length; i += 2)
                {
                    byte s = data[i];
                    data[i] = data[i + 1];
                    data[i + 1] = s;
                }
            }
            return data;
        }

        /// <summary>
        /// Delagate to write XML start node.
        /// </summary>
        /// <param name="o"></param>
        private void xml_sacb(object o)
        {
            // Every callback argument is an element name or a text string, so these casts hold for
            // all calls from ReadObject.
            writter.WriteStartElement((string)o);
        }

        /// <summary>
        /// Delegate that writes no start node for a dictionary key's value.
        /// </summary>
        /// <param name="o"></param>
        private void xml_sacb_key(object o)
        {

        }

        /// <summary>
        /// Delegate to write XML inner node.
        /// </summary>
        /// <param name="o"></param>
        private void xml_iacb(object o)
        {
            // WriteString escapes markup characters, so text from the plist cannot break the XML
            // structure.
            writter.WriteString((string)o);
        }

        /// <summary>
        /// Delegate to write XML end node.
        /// </summary>
        /// <param name="o"></param>
        private void xml_eacb(object o)
        {
            // Closes whichever element was opened most recently; an element with no inner text is
            // written as an empty element.
            writter.WriteEndElement();
        }

        /// <summary>
        /// Delegate that writes no end node for a dictionary key's value.
        /// </summary>
        /// <param name="o"></param>
        private void xml_eacb_key(object o)
        {

        }

        /// <summary>
        /// Recursively read objects in binary plist and use the delegates to out them.
        /// </summary>
        /// <param name="offset"></param>
        /// <param name="sacb"></param>
        /// <param name="iacb"></param>
        /// <param name="eacb"></param>
        private void ReadObject(int offset, SACB sacb, IACB iacb, EACB eacb)
        {
            byte var;
            byte tag;
            byte count;
            UInt64 len;

            // The object number must index the offset table; references inside containers come
            // straight from the file, so they are checked here.
            if (offset < 0 || offset >= _tableOffset.Count)
                throw new Exception("object reference out of range");
            // Add returns false if the object is already being read higher up the recursion, which
            // means the graph contains a cycle. The same object may still appear more than once if
            // it is not nested in itself.
            if (!_objectsInProgress.Add(offset))
                throw new Exception("circular object reference");

            // Jumps the shared cursor to this object. Any caller that needs its own position
            // afterwards has to save it first.
            _read_ptr_offset = (int)_tableOffset[offset];
            
            Get(out var);
            // The singleton values only open an element; the eacb call at the end of this method
            // closes it, so each becomes an empty element.
            if(var == 0)
            {                // null
                sacb("null");
            }
            else if (var == 8)
            {        // false
                sacb("false");
            }
            else if (var == 9)
            {        // true
                sacb("true");
            }
            else
            {
                tag = (byte)(var & 0xf0);
                count = (byte)(var & 0x0f);
                // The low nibble gives the byte width as a power of two: count 0 reads 1 byte and
                // count 3 reads 8 bytes. The value is printed as an unsigned number.
                if(tag == 0x10)
                {            // int
                    len = GetVariableLenValue(1 << count);
                    sacb("integer");
                    iacb(len.ToString());
                }
                else if (tag == 0x20)
                {        // real
                    // Only 4-byte and 8-byte reals are accepted. The "R" format with the invariant
                    // culture gives text that round-trips and always uses a dot as the decimal
                    // separator.
                    int int_size = 1 << count;
                    if (int_size == 4)
                    {
                        float f;
                        Get(out f);
                        sacb("real");
                        iacb(f.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                    }
                    else if (int_size == 8)
                    {
                        double d;
                        Get(out d);
                        sacb("real");
                        iacb(d.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                    }
                    else
                    {
                        throw new Exception("real length unsupported");
                    }
                }
                else if(tag == 0x30)
                {        // NSDate
                    int int_size = 1 << count;
                    // Dates must be stored as 8-byte doubles; any other width throws.
                    if (int_size == 8)
                    {
                        double v;
                        DateTime date;
                        Get(out v);
                        // Dates are seconds from 2001-01-01 UTC; the parts are zero padded, so 0
                        // seconds prints as 2001-01-01T00:00:00Z.
                        date = new DateTime(2001, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(v);
                        sacb("date");
                        iacb(String.Format("{0:D4}-{1:D2}-{2:D2}T{3:D2}:{4:D2}:{5:D2}Z", date.Year, date.Month, date.Day, date.Hour, date.Minute, date.Second));
                    }
                    else
                    {
                        throw new Exception("date length unsupported");
                    }
                }
                else if(tag == 0x40)
                {        // data
                    // Raw bytes are written as Base64 text.
                    byte[] data = GetByteData(count, 1);
                    sacb("data");
                    iacb(Convert.ToBase64String(data));
                }
                else if(tag == 0x50)
                {        // ascii string
                    byte[] data = GetByteData(count, 1);
                    sacb("string");
                    iacb(Encoding.ASCII.GetString(data));
                }
                else if(tag == 0x60)
                {        // utf16 string
                    // The length counts UTF-16 code units, so GetByteData reads twice that many
                    // bytes.
                    byte[] data = GetByteData(count, 2);
                    sacb("string");
                    iacb(Encoding.Unicode.GetString(data));
                }
                else if(tag == 0x80)
                {        // UID
                    int int_size = 1 << count;
                    // A UID becomes a dict holding a CF$UID key and an integer value. The key and
                    // integer are closed here, and the dict itself is closed by the eacb call at
                    // the end of this method.
                    sacb("dict");
                    sacb("key");
                    iacb("CF$UID");
                    eacb(null);
                    sacb("integer");
                    iacb(GetVariableLenValue(int_size).ToString());
                    eacb(null);
                }
                else if(tag == 0xa0)
                {        // array
                    List<UInt64> array_refs;
                    int r_offset;
                    // Reads every reference before any child is visited, because each child moves
                    // the shared cursor to its own offset.
                    len = GetLength(count);
                    // Each reference takes _offsetRefSize bytes, so a count larger than the
                    // remaining bytes allow is rejected before any allocation.
                    if (len > RemainingBytes() / _offsetRefSize)
                        throw new Exception("array length out of range");
                    array_refs = new List<UInt64>((int)len);
                    for (UInt64 i = 0; i < len; i++)
                    {
                        array_refs.Add(GetVariableLenValue(_offsetRefSize));
                    }
                    // Saves the position just past the reference list.
                    r_offset = _read_ptr_offset;
                    sacb("array");
                    foreach (UInt64 n in array_refs)
                    {
                        ReadObject((int)n, sacb, iacb, eacb);
                    }
                    // Restores the cursor after the children have moved it.
                    _read_ptr_offset = r_offset;
                }
                else if(tag == 0xd0)
                {        // dict
                    List<UInt64> keys_offsets;
                    List<UInt64> objs;
                    int r_offset;

                    len = GetLength(count);
                    // A dictionary stores 2 * len references, which is why the remaining bytes are
                    // divided by twice the ref size.
                    if (len > RemainingBytes() / (2UL * _offsetRefSize))
                        throw new Exception("dict length out of range");
                    keys_offsets = new List<UInt64>((int)len);
                    objs = new List<UInt64>((int)len);
                    for (UInt64 i = 0; i < len; i++)
                    {
                        // The first len references are written inside each <key> element, and the
                        // second len references are written as the values that follow.
                        objs.Add(GetVariableLenValue(_offsetRefSize));
                    }
                    for (UInt64 i = 0; i < len; i++)
                    {
                        keys_offsets.Add(GetVariableLenValue(_offsetRefSize));
                    }

                    r_offset = _read_ptr_offset;
                    sacb("dict");
                    for (UInt64 i = 0; i < len; i++)
                    {
                        sacb("key");
                        // Delegates compare equal when they have the same target and method, so
                        // this branch runs only for the XML callbacks. It reads the key object
                        // with no-op start and end callbacks, so the key's text goes directly into
                        // <key> and is not wrapped in a <string> element.
                        if (iacb == new IACB(xml_iacb))
                        {
                            ReadObject((int)objs[(int)i], new SACB(xml_sacb_key), iacb, new EACB(xml_eacb_key));
                        }
                        else
                        {
                            ReadObject((int)objs[(int)i], sacb, iacb, eacb);
                        }
                        eacb(null);
                        // The value is written after the closed key, so the XML alternates key and
                        // value as the plist format requires.
                        ReadObject((int)keys_offsets[(int)i], sacb, iacb, eacb);
                    }
                    _read_ptr_offset = r_offset;
                }
            }
            // Closes the element this object opened; for a UID it closes the outer dict.
            eacb(null);
            // Removed only on normal exit, so siblings may refer to the same object again. After
            // an exception the entry stays until Parse clears the set.
            _objectsInProgress.Remove(offset);
        }
        
        /// <summary>
        /// Convert the binary plist to XML, which is output to the give stream.
        /// </summary>
        /// <param name="stream"></param>
        private void ToXML(Stream stream)
        {
            // The check uses the null buffer that a failed Load leaves behind.
            if (_file_cont == null)
                throw new Exception("No binary plist file loaded");

            // The writer is stored in the field the xml_* callbacks use, so it must be assigned
            // before ReadObject runs. Output is indented with one tab per level.
            writter = new XmlTextWriter(stream, System.Text.Encoding.UTF8);
            writter.Formatting = Formatting.Indented;
            writter.Indentation = 1;
            writter.IndentChar = '\t';

            writter.WriteStartDocument();
            writter.WriteDocType("plist", "-//Apple//DTD PLIST 1.0//EN", "http://www.apple.com/DTDs/PropertyList-1.0.dtd", null);
            writter.WriteStartElement("plist");
            writter.WriteStartAttribute("version");
            writter.WriteString("1.0");
            writter.WriteEndAttribute();

            // Writes the whole object graph inside the <plist> root element.
            ReadObject((int)_topObject, new SACB(xml_sacb), new IACB(xml_iacb), new EACB(xml_eacb));

            writter.WriteEndElement();
            writter.WriteEndDocument();
            // Flush pushes the buffered output into the stream without closing it, so callers can
            // still read a MemoryStream afterwards.
            writter.Flush();
        }

        /// <summary>
        /// Convert the binary plist to XML, which is output to the given file.
        /// </summary>
        /// <param name="filename"></param>
        public void ToXMLFile(string filename)
        {
            // FileMode.Create truncates any existing file before the XML is written.
            Stream stream = new FileStream(filename, FileMode.Create, FileAccess.Write);
            ToXML(stream);
            stream.Close();
        }

        /// <summary>
        /// Convert the binary plist to an XML string.
        /// </summary>
        /// <returns></returns>
        public string GetXMLString()
        {
            MemoryStream stream = new MemoryStream();
            ToXML(stream);
            // The writer leaves the position at the end of the stream, so it is rewound before the
            // text is read back.
            stream.Position = 0;
            StreamReader reader = new StreamReader(stream, Encoding.UTF8);
            string result = reader.ReadToEnd();
            reader.Close();

            return result;
        }

        /// <summary>
        /// Start, inner-text and end callbacks used by ReadObject; each receives an element name, a
        /// text string or null.
        /// </summary>
        delegate void SACB(object o);
        delegate void IACB(object o);
        delegate void EACB(object o);

        /// <summary>
        /// Delagate to extract metadata from .mbdb file, start node.
        /// </summary>
        /// <param name="o"></param>
        private void mdi_sacb(object o)
        {
        }

        /// <summary>
        /// Delagate to extract metadata from .mbdb file, inner node.
        /// </summary>
        /// <param name="o"></param>
        private void mdi_iacb(object o)
        {
            // Records only the first text after a "Metadata" text seen during the walk; once
            // mdi_data is set, later texts are ignored.
            if (mdi_data == null)
            {
                if (mdi_is_metadata)
                {
                    // The value after the marker is expected to be Base64 text, which is decoded
                    // into the nested plist bytes. Invalid Base64 throws FormatException.
                    mdi_data = Convert.FromBase64String((string)o);
                }
                else if((string)o == "Metadata")
                {
                    mdi_is_metadata = true;
                }
                    
            }
        }

        /// <summary>
        /// Delagate to extract metadata from .mbdb file, end node.
        /// </summary>
        /// <param name="o"></param>
        private void mdi_eacb(object o)
        {
        }

        /// <summary>
        /// Delagate to extract metadata from .mbdb file, inner node.
        /// </summary>
        /// <param name="o"></param>
        private void mdi_iacb2(object o)
        {
            // Same one-shot pattern as mdi_iacb: the first text after a "Path" text becomes the
            // result.
            if (mdi_path == null)
            {
                if (mdi_is_path)
                {
                    mdi_path = (string)o;
                }
                else if((string)o == "Path")
                {
                    mdi_is_path = true;
                }
                    
            }
        }
        private bool mdi_is_metadata;
        private byte[] mdi_data;
        private bool mdi_is_path;
        private string mdi_path;

        public string MDIGetPath()
        {
            // The first walk only fills mdi_data from the outer plist.
            ReadObject((int)_topObject, new BinaryPlist.SACB(mdi_sacb), new BinaryPlist.IACB(mdi_iacb), new BinaryPlist.EACB(mdi_eacb));
            // Replaces the loaded buffer and offset table with the nested plist, so the second
            // walk starts at that plist's top object.
            Load(mdi_data);
            // The second walk collects the text that follows "Path" in the nested plist; the
            // result is null if no such text appears.
            ReadObject((int)_topObject, new BinaryPlist.SACB(mdi_sacb), new BinaryPlist.IACB(mdi_iacb2), new BinaryPlist.EACB(mdi_eacb));

            return mdi_path;
        }

        public static int mdinfo(string filename, out string Domain, out string Path)
        {
            BinaryPlist plist = new BinaryPlist();

            // Load's result is not checked here, so a failed load shows up as an exception from
            // the walk in MDIGetPath.
            plist.Load(filename);
            Domain = null;
            Path = plist.MDIGetPath();

            return 0;
        }

        public static int bplist2xml(byte[] ptr, int len, out byte[] xml, bool debug = false)
        {
            BinaryPlist plist = new BinaryPlist();

            // If Load fails, GetXMLString throws the "No binary plist file loaded" exception.
            plist.Load(ptr);
            string str = plist.GetXMLString();
            xml = Encoding.UTF8.GetBytes(str);

            return xml.Length;
        }

        public static int bplist2xml(string filename, out byte[] xml, bool debug = false)
        {
            BinaryPlist plist = new BinaryPlist();

            plist.Load(filename);
            string str = plist.GetXMLString();
            xml = Encoding.UTF8.GetBytes(str);

            return xml.Length;
        }
    }
}
