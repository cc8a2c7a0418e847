/*
 * Lists parsed voicemails in a WPF grid, where they can be filtered, entries with a particular
 * flag value hidden, and their cached audio files copied to a folder the user picks. A value
 * converter turns URLs found in text into clickable hyperlinks. BinaryPlist loads a binary
 * property list, checks its header and trailer, and builds a table of object offsets. ReadObject
 * then walks the object graph from the top object and reports each element through three
 * callbacks: start, text and end. One callback set writes an XML property list; another pulls a
 * nested plist out of the value after "Metadata" and returns the string that follows "Path". Load
 * must succeed before GetXMLString or MDIGetPath is called.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Navigation;
using System.Xml;
using iExplorer.Database_Parsing.Backups.Voicemail;
using iExplorer.Utilities;
using Selmelin;

namespace iExplorer
{
    /// <summary>
    /// P/Invoke declarations for reading the cursor position and the extended window style.
    /// </summary>
    public static class Win32
    {
        /// <summary>
        /// Sequential layout makes X then Y marshal as the two consecutive ints that the native
        /// GetCursorPos call fills.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct POINT
        {
            public int X;

            public int Y;

            public POINT(int x, int y)
            {
                X = x;
                Y = y;
            }
        }

        /// <summary>
        /// Index passed to GetWindowLong/SetWindowLong to select the extended style value rather
        /// than the normal style.
        /// </summary>
        public static int GWL_EXSTYLE = -20;

        /// <summary>
        /// Bit flag (0x80000) that is ORed into or masked out of the value returned for
        /// GWL_EXSTYLE.
        /// </summary>
        public static int WS_EX_LAYERED = 524288;

        /// <summary>
        /// Bit flag (0x20), combined with the extended style value in the same way as
        /// WS_EX_LAYERED.
        /// </summary>
        public static int WS_EX_TRANSPARENT = 32;

        /// <summary>
        /// Fills pt with the cursor position in screen coordinates and returns false if the native
        /// call fails.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern bool GetCursorPos(out POINT pt);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern int GetWindowLong(nint hWnd, int nIndex);

        /// <summary>
        /// Returns the previous value stored at nIndex, so callers can read, modify and write back
        /// the style in one sequence.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern int SetWindowLong(nint hWnd, int nIndex, int newVal);
    }
    /// <summary>
    /// One-way converter that turns a string into a wrapping TextBlock in which every
    /// whitespace-separated word equal to a URL match becomes a Hyperlink.
    /// </summary>
    internal class HyperlinkConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            int position = 0;
            MatchCollection matchCollection = null;
            string text = value as string;
            // Matches an http, https or ftp scheme (in a few fixed casings), then a host with at
            // least one dotted part and an optional path; the last class has no '.', ',' or ':',
            // so sentence punctuation after a URL is not captured.
            string pattern = "((Http|HTTP|http|ftp|https):\\/\\/[\\w\\-_]+(\\.[\\w\\-_]+)+([\\w\\-\\.,@?^=%&amp;:/~\\+#]*[\\w\\-\\@?^=%&amp;/~\\+#])?)";
            TextBlock textBlock = new TextBlock();
            textBlock.TextWrapping = TextWrapping.Wrap;
            string lowerText = text.ToLower();
            if (lowerText.StartsWith("www."))
            {
                text = "http://" + text;
            }
            text = text.Replace(" www.", " http://www.");
            matchCollection = Regex.Matches(text, pattern);
            // Split removes the separators, so the loop below re-inserts each one from text by
            // position to keep the original spacing and line breaks.
            string[] words = text.Split(new char[3] { ' ', '\n', '\r' });
            foreach (string word in words)
            {
                bool isLink = false;
                foreach (Match item in matchCollection)
                {
                    // The whole trimmed word must equal the match, so a URL followed by a period
                    // or wrapped in brackets stays plain text.
                    if (item.Value == word.Trim())
                    {
                        Hyperlink hyperlink = new Hyperlink
                        {
                            NavigateUri = new Uri(item.Value)
                        };
                        hyperlink.Inlines.Add(item.Value);
                        hyperlink.RequestNavigate += Hyperlink_RequestNavigate;
                        textBlock.Inlines.Add(hyperlink);
                        isLink = true;
                    }
                }
                if (!isLink)
                {
                    textBlock.Inlines.Add(word);
                }
                position += word.Length;
                if (position < text.Length)
                {
                    textBlock.Inlines.Add(text[position].ToString());
                    position++;
                }
            }
            return textBlock;
        }

        /// <summary>
        /// Hands the URI string to Process.Start so the system opens it outside the application.
        /// </summary>
        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            Process.Start(e.Uri.ToString());
        }

        /// <summary>
        /// Binding back from the TextBlock is unsupported; the converter is used one way only.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    internal partial class IEVoicemailControl : IECenterViewAreaUserControl
    {
        private IEFileSystemItem _currentFSI;

        public IEFSIVoicemailRoot vmRootFSI;

        public List<IEVoicemailItem> exportItems;

        public string filePath;

        /// <summary>
        /// Links the details control back to this control before any voicemail data is set.
        /// </summary>
        public IEVoicemailControl(IETabItemControl tic)
            : base(tic)
        {
            InitializeComponent();
            IEVoicemailDetailsControl1.ParentVoicemailControl = this;
            exportItems = new List<IEVoicemailItem>();
            // Setting IsChecked fires the Checked handler; ToggleDeletedVoicemails returns early
            // here because vmRootFSI is still null.
            cb_ShowDeletedVoicemails.IsChecked = true;
        }

        public IEFileSystemItem getCurrentFSI()
        {
            return _currentFSI;
        }

        /// <summary>
        /// Takes a voicemail root item, parses its database on first use and binds the full list to
        /// the grid.
        /// </summary>
        public override void SetCurrentParentFSI(IEFileSystemItem fsi)
        {
            vmRootFSI = (IEFSIVoicemailRoot)fsi;
            vmRootFSI.voicemailDatabase.ParseIfNeeded();
            IEVoicemailDetailsControl1.voicemailsDataGrid.ItemsSource = vmRootFSI.voicemailDatabase.Voicemails;
            // Applies a default sort and selection only when there are rows and none is selected
            // yet, so a user's earlier selection is kept.
            if (IEVoicemailDetailsControl1.voicemailsDataGrid.Items.Count > 0 && IEVoicemailDetailsControl1.voicemailsDataGrid.SelectedItems.Count == 0)
            {
                // Sorts by the column at index 1 and marks its header as ascending so the sort
                // arrow matches the SortDescription.
                DataGridColumn dataGridColumn = IEVoicemailDetailsControl1.voicemailsDataGrid.Columns[1];
                dataGridColumn.SortDirection = ListSortDirection.Ascending;
                IEVoicemailDetailsControl1.voicemailsDataGrid.Items.SortDescriptions.Add(new SortDescription(dataGridColumn.SortMemberPath, ListSortDirection.Ascending));
                IEVoicemailDetailsControl1.voicemailsDataGrid.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// Returns the chosen path, or null when the dialog is closed without OK; callers treat
        /// null or empty as cancel.
        /// </summary>
        private string GetUserSelectedExportDirectory()
        {
            System.Windows.Forms.FolderBrowserDialog folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();
            folderBrowserDialog.Description = "Select target folder to export file(s) to.";
            System.Windows.Forms.DialogResult dialogResult = folderBrowserDialog.ShowDialog();
            if (dialogResult == System.Windows.Forms.DialogResult.OK)
            {
                return folderBrowserDialog.SelectedPath;
            }
            return null;
        }

        /// <summary>
        /// Copies the cached audio file of each voicemail into targetDir, showing an indefinite
        /// status item while it runs and a summary dialog at the end.
        /// </summary>
        private void ExportVoicemailList(List<IEVoicemailItem> vmList, string targetDir)
        {
            string exportedFiles = null;
            string fileName = null;
            Directory.CreateDirectory(targetDir);
            var statusItem = MPStatusManager.CreateIndefiniteItem("Exporting voicemails");
            foreach (IEVoicemailItem vm in vmList)
            {
                try
                {
                    // Wrapping the item in a file-system item gives access to its CachedFilePath,
                    // the local file that gets copied.
                    IEFSIVoicemailItem voicemailFSI = new IEFSIVoicemailItem(vmRootFSI, vm);
                    string cachedFilePath = voicemailFSI.CachedFilePath;
                    // Names the file from contact name and creation date; colons become dots and
                    // slashes become dashes because neither is allowed in Windows file names.
                    string baseName = (vm.ContactName + " " + vm.DateCreated).Replace(":", ".").Replace("/", "-");
                    fileName = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(baseName) + ".amr";
                    if (fileName.Length == 0)
                    {
                        fileName = "Exported Voicemail";
                    }
                    string targetPath = Path.Combine(targetDir, fileName);
                    targetPath = MPUtilities.IncrementFilePathIfNeeded(targetPath);
                    // File.Copy without the overwrite flag throws if the target exists, which ends
                    // the whole export through the catch below.
                    File.Copy(cachedFilePath, targetPath);
                    // Collects one file name per line for the summary dialog.
                    exportedFiles = exportedFiles + MPUtilities.GetFileNameFromFullPath(targetPath) + "\n";
                }
                catch
                {
                    // On the first failure the status item is removed, an error box names
                    // fileName, and the export stops; files already copied stay in place.
                    MPStatusManager.RemoveItem(statusItem);
                    statusItem = null;
                    MPMessageBox errorBox = new MPMessageBox();
                    errorBox.Owner = Application.Current.MainWindow;
                    errorBox.Title = "iExplorer - Export Voicemails";
                    errorBox.MessageHeaderText = "An error occured while trying to export the following file:";
                    errorBox.MessageBodyText = fileName;
                    errorBox.LeftButtonVisibility = false;
                    errorBox.RightButtonText = "OK";
                    errorBox.DontShowText = null;
                    errorBox.Display();
                    return;
                }
            }
            MPStatusManager.RemoveItem(statusItem);
            statusItem = null;
            MPMessageBox doneBox = new MPMessageBox();
            doneBox.Owner = Application.Current.MainWindow;
            doneBox.Title = "iExplorer - Export Voicemails";
            doneBox.MessageHeaderText = "iExplorer successfully finished exporting the following files:";
            doneBox.MessageBodyText = exportedFiles;
            doneBox.LeftButtonText = "Show in Folder";
            doneBox.RightButtonText = "OK";
            doneBox.RightButtonFocus();
            doneBox.DontShowText = null;
            doneBox.Display();
            MPMessageBoxResult result = doneBox.Result;
            // The left button ("Show in Folder") opens Explorer on the export folder.
            if (result == MPMessageBoxResult.LeftButton)
            {
                Process.Start("explorer.exe", targetDir);
            }
        }

        private void btn_ExportSelected_Click(object sender, RoutedEventArgs e)
        {
            // Unregistered copies show the registration dialog instead of exporting.
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                // Dispatcher.Invoke runs the modal dialog on the main window's UI thread.
                IEMainWindow.ActiveWindow.Dispatcher.Invoke((Action)delegate
                {
                    new IERegisterWindowDialog().ShowModal();
                }, new object[0]);
                return;
            }
            if (IEVoicemailDetailsControl1.voicemailsDataGrid.SelectedItems.Count > 0)
            {
                string text = GetUserSelectedExportDirectory();
                if (!string.IsNullOrEmpty(text))
                {
                    List<IEVoicemailItem> list = new List<IEVoicemailItem>();
                    // Copies the grid selection into a list so the export works on a fixed set of
                    // items even if the selection changes later.
                    foreach (IEVoicemailItem selectedItem in IEVoicemailDetailsControl1.voicemailsDataGrid.SelectedItems)
                    {
                        list.Add(selectedItem);
                    }
                    ExportVoicemailList(list, text);
                }
            }
        }

        private void btn_ExportAll_Click(object sender, RoutedEventArgs e)
        {
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                IEMainWindow.ActiveWindow.Dispatcher.Invoke((Action)delegate
                {
                    new IERegisterWindowDialog().ShowModal();
                }, new object[0]);
                return;
            }
            if (IEVoicemailDetailsControl1.voicemailsDataGrid.Items.Count > 0)
            {
                string text = GetUserSelectedExportDirectory();
                if (!string.IsNullOrEmpty(text))
                {
                    // Exporting all items goes into a "Saved Voicemails" subfolder, which
                    // ExportVoicemailList creates if needed.
                    text = Path.Combine(text, "Saved Voicemails");
                    List<IEVoicemailItem> list = new List<IEVoicemailItem>();
                    // Items is the grid's current view, so an active filter or the
                    // deleted-voicemail toggle limits what gets exported.
                    foreach (IEVoicemailItem item in IEVoicemailDetailsControl1.voicemailsDataGrid.Items)
                    {
                        list.Add(item);
                    }
                    ExportVoicemailList(list, text);
                }
            }
        }

        /// <summary>
        /// Filters the full Voicemails list, ignoring case, by contact name, by the date's default
        /// string form or by duration in seconds; an empty filter matches every item.
        /// </summary>
        public override void FilterTextChanged(string filterTxt)
        {
            if (vmRootFSI.voicemailDatabase.Voicemails.Count > 0)
            {
                // The first row is selected before ItemsSource is replaced below.
                IEVoicemailDetailsControl1.voicemailsDataGrid.SelectedIndex = 0;
            }
            filterTxt = filterTxt.ToUpper();
            // The query is deferred, so the grid re-runs it against the current Voicemails list
            // each time it enumerates the source.
            IEnumerable<IEVoicemailItem> itemsSource = from x in vmRootFSI.voicemailDatabase.Voicemails
                                                       where x.ContactName.ToUpper().Contains(filterTxt) || x.DateCreated.ToString().ToUpper().Contains(filterTxt) || x.DurationInSeconds.ToString().ToUpper().Contains(filterTxt)
                                                       select x;
            IEVoicemailDetailsControl1.voicemailsDataGrid.ItemsSource = itemsSource;
        }

        public override bool NeedsProgressOverlay => false;

        public override string ProgressOverlayText => "Performing backup, please wait";

        private void cb_ShowDeletedVoicemails_Checked(object sender, RoutedEventArgs e)
        {
            ToggleDeletedVoicemails();
        }

        private void cb_ShowDeletedVoicemails_Unchecked(object sender, RoutedEventArgs e)
        {
            ToggleDeletedVoicemails();
        }

        /// <summary>
        /// Rebinds the grid to either every voicemail or only those whose Flags differ from 75,
        /// depending on the checkbox.
        /// </summary>
        private void ToggleDeletedVoicemails()
        {
            List<IEVoicemailItem> list = new List<IEVoicemailItem>();
            if (vmRootFSI != null)
            {
                bool? isChecked = cb_ShowDeletedVoicemails.IsChecked;
                // The list is filtered both when the box is unchecked and when it is indeterminate
                // (null); only a definite true shows everything.
                if (!(isChecked.GetValueOrDefault() && isChecked.HasValue))
                {
                    foreach (IEVoicemailItem voicemail in vmRootFSI.voicemailDatabase.Voicemails)
                    {
                        if (voicemail.Flags != 75)
                        {
                            list.Add(voicemail);
                        }
                    }
                    IEVoicemailDetailsControl1.voicemailsDataGrid.ItemsSource = list;
                }
                else
                {
                    IEVoicemailDetailsControl1.voicemailsDataGrid.ItemsSource = vmRootFSI.voicemailDatabase.Voicemails;
                }
            }
        }
    }
    /// <summary>
    /// Reads a binary property list from bytes held in memory. Each object is reached through an
    /// index into the offset table, and ReadObject reports it as nested start, text and end events.
    /// </summary>
    internal class BinaryPlist
    {
        /// <summary>
        /// The three callback shapes: start an element named by o, write text o, end the current
        /// element.
        /// </summary>
        private delegate void SACB(object o);

        private delegate void IACB(object o);

        private delegate void EACB(object o);

        /// <summary>
        /// Required leading bytes of the file, checked by Parse before anything else is read.
        /// </summary>
        private static byte[] _magic = new byte[6] { 98, 112, 108, 105, 115, 116 };

        /// <summary>
        /// Format bytes that must follow _magic directly.
        /// </summary>
        private static byte[] _format = new byte[2] { 48, 48 };

        /// <summary>
        /// Trailer bytes read from the end of the file: 1 byte offset size, 1 byte reference size,
        /// then three 8-byte values (object count, top object, table offset), 1+1+8+8+8 = 26.
        /// </summary>
        private const int _trailer_size = 26;

        /// <summary>
        /// The tag constants are the high nibble of an object's marker byte; the low nibble holds a
        /// size or length.
        /// </summary>
        private const byte kTagSimple = 0;

        private const byte kTagInt = 16;

        private const byte kTagReal = 32;

        private const byte kTagDate = 48;

        private const byte kTagData = 64;

        private const byte kTagASCIIString = 80;

        private const byte kTagUnicodeString = 96;

        private const byte kTagUID = 128;

        private const byte kTagArray = 160;

        private const byte kTagDictionary = 208;

        /// <summary>
        /// Full marker bytes for tag 0; ReadObject handles null, false and true.
        /// </summary>
        private const byte kValueNull = 0;

        private const byte kValueFalse = 8;

        private const byte kValueTrue = 9;

        private const byte kValueFiller = 15;

        private byte[] _file_cont;

        /// <summary>
        /// Shared cursor into _file_cont; every Get and GetVariableLenValue call moves it forward,
        /// and ReadObject moves it to each object's position.
        /// </summary>
        private int _read_ptr_offset;

        /// <summary>
        /// Width in bytes (1 to 8) of each entry in the offset table.
        /// </summary>
        private byte _offsetIntSize;

        /// <summary>
        /// Width in bytes (1 to 8) of each object reference stored inside arrays and dictionaries.
        /// </summary>
        private byte _offsetRefSize;

        private ulong _numObjects;

        private ulong _topObject;

        private ulong _offsetTableOffset;

        /// <summary>
        /// Maps an object index to its byte position in _file_cont; filled by Parse.
        /// </summary>
        private List<ulong> _tableOffset;

        /// <summary>
        /// Indices of objects currently being read, used to reject references that lead back to an
        /// object that is still open.
        /// </summary>
        private HashSet<int> _objectsInProgress = new HashSet<int>();

        private XmlTextWriter writter;

        /// <summary>
        /// State for MDIGetPath: flags set once the "Metadata" or "Path" text has been seen, and
        /// the values captured right after them.
        /// </summary>
        private bool mdi_is_metadata;

        private byte[] mdi_data;

        private bool mdi_is_path;

        private string mdi_path;

        public BinaryPlist()
        {
            _read_ptr_offset = 0;
            mdi_is_metadata = false;
            mdi_data = null;
            mdi_is_path = false;
            mdi_path = null;
        }

        /// <summary>
        /// Returns false rather than throwing when either array has fewer than len bytes after its
        /// offset.
        /// </summary>
        private bool CompareByteArray(byte[] array1, int offset1, byte[] array2, int offset2, int len)
        {
            if ((array1.Length - offset1 < len) || (array2.Length - offset2 < len))
            {
                return false;
            }
            for (int i = 0; i < len; i++)
            {
                if (array1[offset1 + i] != array2[offset2 + i])
                {
                    return false;
                }
            }
            return true;
        }

        private bool CompareByteArray(byte[] array1, byte[] array2, int len)
        {
            return CompareByteArray(array1, 0, array2, 0, len);
        }

        private void Get(out byte var)
        {
            var = _file_cont[_read_ptr_offset];
            _read_ptr_offset++;
        }

        /// <summary>
        /// Reads 8 bytes as a big-endian value; on little-endian machines it shifts each byte into
        /// place, so 00 00 00 00 00 00 01 0A gives 266.
        /// </summary>
        private void Get(out ulong var)
        {
            if (BitConverter.IsLittleEndian)
            {
                var = 0uL;
                for (int i = 0; i < 8; i++)
                {
                    byte b = _file_cont[_read_ptr_offset];
                    var |= (ulong)b << 56 - i * 8;
                    _read_ptr_offset++;
                }
            }
            else
            {
                var = BitConverter.ToUInt64(_file_cont, _read_ptr_offset);
                _read_ptr_offset += 8;
            }
        }

        /// <summary>
        /// Reads 8 big-endian bytes and reinterprets their bits as an IEEE double.
        /// </summary>
        private void Get(out double var)
        {
            var = BitConverter.Int64BitsToDouble((long)GetVariableLenValue(8));
        }

        /// <summary>
        /// Reverses the 4 big-endian bytes on little-endian machines so BitConverter reads the
        /// float correctly.
        /// </summary>
        private void Get(out float var)
        {
            if (BitConverter.IsLittleEndian)
            {
                byte[] array = new byte[4];
                Get(out array[3]);
                Get(out array[2]);
                Get(out array[1]);
                Get(out array[0]);
                var = BitConverter.ToSingle(array, 0);
            }
            else
            {
                var = BitConverter.ToSingle(_file_cont, _read_ptr_offset);
                _read_ptr_offset += 4;
            }
        }

        /// <summary>
        /// Throws when fewer than count bytes remain after the cursor, or when the cursor lies
        /// outside the buffer.
        /// </summary>
        private void EnsureAvailable(ulong count)
        {
            if (_read_ptr_offset < 0 || _read_ptr_offset > _file_cont.Length || (ulong)(_file_cont.Length - _read_ptr_offset) < count)
            {
                throw new Exception("object data out of range");
            }
        }

        private void Get(out byte[] var, int len)
        {
            if (len < 0)
            {
                throw new Exception("object data out of range");
            }
            EnsureAvailable((ulong)len);
            var = new byte[len];
            Buffer.BlockCopy(_file_cont, _read_ptr_offset, var, 0, len);
            _read_ptr_offset += len;
        }

        /// <summary>
        /// Reads int_size bytes as a big-endian unsigned value; with int_size 2 and bytes 01 02 the
        /// result is 258.
        /// </summary>
        private ulong GetVariableLenValue(int int_size)
        {
            EnsureAvailable((ulong)int_size);
            ulong value = 0uL;
            for (int i = 0; i < int_size; i++)
            {
                ulong current = _file_cont[_read_ptr_offset];
                _read_ptr_offset++;
                value |= current << (int_size - 1 - i) * 8;
            }
            return value;
        }

        /// <summary>
        /// Checks the header, reads the trailer and fills _tableOffset; any inconsistency throws,
        /// which Load turns into a false result.
        /// </summary>
        private void Parse()
        {
            _objectsInProgress.Clear();
            if (_file_cont.Length < (_magic.Length + _format.Length + 26))
            {
                throw new Exception();
            }
            if (!CompareByteArray(_file_cont, _magic, _magic.Length))
            {
                throw new Exception();
            }
            if (!CompareByteArray(_file_cont, _magic.Length, _format, 0, _format.Length))
            {
                throw new Exception();
            }
            // The cursor jumps to the trailer at the end of the file before any object data is
            // read.
            _read_ptr_offset = _file_cont.Length - 26;
            Get(out _offsetIntSize);
            Get(out _offsetRefSize);
            Get(out _numObjects);
            Get(out _topObject);
            Get(out _offsetTableOffset);
            if (_offsetIntSize == 0 || _offsetIntSize > 8 || _offsetRefSize == 0 || _offsetRefSize > 8)
            {
                throw new Exception();
            }
            // The offset table must fit between its start and the trailer: for example, 10 objects
            // with 2-byte offsets need 20 bytes before the trailer begins.
            ulong tableEnd = (ulong)(_file_cont.Length - 26);
            if (_offsetTableOffset > tableEnd || _numObjects > (tableEnd - _offsetTableOffset) / _offsetIntSize || _topObject >= _numObjects)
            {
                throw new Exception();
            }
            _tableOffset = new List<ulong>((int)_numObjects);
            // The offset table sits at _offsetTableOffset and is read entry by entry with the
            // _offsetIntSize width.
            _read_ptr_offset = (int)_offsetTableOffset;
            for (ulong i = 0uL; i < _numObjects; i++)
            {
                ulong objectOffset = GetVariableLenValue(_offsetIntSize);
                if (objectOffset >= (ulong)_file_cont.Length)
                {
                    throw new Exception();
                }
                _tableOffset.Add(objectOffset);
            }
        }

        /// <summary>
        /// Returns false and clears _file_cont on any read or parse error, so a later ToXML call
        /// throws "No binary plist file loaded".
        /// </summary>
        public bool Load(string filename)
        {
            try
            {
                _file_cont = File.ReadAllBytes(filename);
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
        /// Works on a private copy of buffer, so later changes to the caller's array do not affect
        /// parsing.
        /// </summary>
        public bool Load(byte[] buffer)
        {
            try
            {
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
        /// Lengths up to 14 sit in the marker's low nibble; 15 means an integer object follows with
        /// the real length, so 0x5F then 0x10 0x14 gives length 20.
        /// </summary>
        private ulong GetLength(byte n)
        {
            if (n != 15)
            {
                return n;
            }
            Get(out byte lengthMarker);
            byte tag = (byte)(lengthMarker & 0xF0);
            byte info = (byte)(lengthMarker & 0xF);
            if (tag == 16)
            {
                return GetVariableLenValue(1 << info);
            }
            throw new Exception("variable sized object with no length definition");
        }

        /// <summary>
        /// Reads length elements of el_size bytes each; the check keeps length × el_size within int
        /// range.
        /// </summary>
        private byte[] GetByteData(byte n, int el_size)
        {
            ulong length = GetLength(n);
            if (length > (ulong)int.MaxValue / (ulong)el_size)
            {
                throw new Exception("object data out of range");
            }
            Get(out byte[] data, (int)length * el_size);
            // UTF-16 data is stored big-endian, so each byte pair is swapped to suit
            // Encoding.Unicode on little-endian machines.
            if (el_size == 2 && BitConverter.IsLittleEndian)
            {
                for (int i = 0; i < data.Length; i += 2)
                {
                    byte b = data[i];
                    data[i] = data[i + 1];
                    data[i + 1] = b;
                }
            }
            return data;
        }

        /// <summary>
        /// The xml_* callbacks map parser events onto XmlTextWriter calls; the *_key variants do
        /// nothing so a key's text goes straight into its key element.
        /// </summary>
        private void xml_sacb(object o)
        {
            writter.WriteStartElement((string)o);
        }

        private void xml_sacb_key(object o)
        {
        }

        private void xml_iacb(object o)
        {
            writter.WriteString((string)o);
        }

        private void xml_eacb(object o)
        {
            writter.WriteEndElement();
        }

        private void xml_eacb_key(object o)
        {
        }

        /// <summary>
        /// Reads the object at table index offset and emits start/text/end events for it and,
        /// recursively, for its children; the last step always calls eacb once for the object
        /// itself.
        /// </summary>
        private void ReadObject(int offset, SACB sacb, IACB iacb, EACB eacb)
        {
            if (offset < 0 || offset >= _tableOffset.Count)
            {
                throw new Exception("object reference out of range");
            }
            // An object may be shared by several parents, but re-entering one that is still open
            // is treated as a loop and rejected.
            if (!_objectsInProgress.Add(offset))
            {
                throw new Exception("object reference loop");
            }
            _read_ptr_offset = (int)_tableOffset[offset];
            Get(out byte marker);
            switch (marker)
            {
                case 0:
                    sacb("null");
                    break;
                case 8:
                    sacb("false");
                    break;
                case 9:
                    sacb("true");
                    break;
                default:
                    {
                        byte tag = (byte)(marker & 0xF0);
                        byte info = (byte)(marker & 0xF);
                        switch (tag)
                        {
                            case 16:
                                {
                                    ulong intValue = GetVariableLenValue(1 << info);
                                    sacb("integer");
                                    iacb(intValue.ToString());
                                    break;
                                }
                            case 32:
                                {
                                    // 1 << info gives the byte width: info 2 means a 4-byte float,
                                    // info 3 an 8-byte double.
                                    switch (1 << info)
                                    {
                                        case 4:
                                            Get(out float floatValue);
                                            sacb("real");
                                            iacb(floatValue.ToString(CultureInfo.InvariantCulture));
                                            break;
                                        case 8:
                                            Get(out double doubleValue);
                                            sacb("real");
                                            iacb(doubleValue.ToString(CultureInfo.InvariantCulture));
                                            break;
                                        default:
                                            throw new Exception("real length unsupported");
                                    }

                                    break;
                                }
                            case 48:
                                {
                                    if (1 << info == 8)
                                    {
                                        Get(out double dateValue);
                                        // Dates are stored as seconds since the start of 2001 UTC;
                                        // for example, 86400.0 gives one day after that point.
                                        DateTime dateTime = new DateTime(2001, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(dateValue);
                                        sacb("date");
                                        // The date is written from the DateTime fields with
                                        // zero padding.
                                        iacb(dateTime.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'Z'", CultureInfo.InvariantCulture));
                                        break;
                                    }
                                    throw new Exception("date length unsupported");
                                }
                            case 64:
                                {
                                    byte[] byteData = GetByteData(info, 1);
                                    sacb("data");
                                    iacb(Convert.ToBase64String(byteData));
                                    break;
                                }
                            case 80:
                                {
                                    byte[] byteData = GetByteData(info, 1);
                                    sacb("string");
                                    iacb(Encoding.ASCII.GetString(byteData));
                                    break;
                                }
                            case 96:
                                {
                                    byte[] byteData = GetByteData(info, 2);
                                    sacb("string");
                                    iacb(Encoding.Unicode.GetString(byteData));
                                    break;
                                }
                            // A UID is written as a dict with key CF$UID and an integer; the eacb
                            // at the end of ReadObject closes that dict.
                            case 128:
                                {
                                    sacb("dict");
                                    sacb("key");
                                    iacb("CF$UID");
                                    eacb(null);
                                    sacb("integer");
                                    iacb(GetVariableLenValue(1 << info).ToString());
                                    eacb(null);
                                    break;
                                }
                            // Array: count references follow the marker; all are read before
                            // recursing, because each child moves the shared cursor.
                            case 160:
                                {
                                    ulong count = GetLength(info);
                                    if (count > (ulong)_file_cont.Length)
                                    {
                                        throw new Exception("object data out of range");
                                    }
                                    EnsureAvailable(count * _offsetRefSize);
                                    List<ulong> valueRefs = new List<ulong>((int)count);
                                    for (ulong i = 0uL; i < count; i++)
                                    {
                                        valueRefs.Add(GetVariableLenValue(_offsetRefSize));
                                    }
                                    // The cursor is saved and restored around the children so that
                                    // it ends just after this object's reference list.
                                    int read_ptr_offset = _read_ptr_offset;
                                    sacb("array");
                                    foreach (ulong valueRef in valueRefs)
                                    {
                                        ReadObject((int)valueRef, sacb, iacb, eacb);
                                    }
                                    _read_ptr_offset = read_ptr_offset;
                                    break;
                                }
                            // Dictionary: count key references come first, then count value
                            // references, in matching order.
                            case 208:
                                {
                                    ulong count = GetLength(info);
                                    if (count > (ulong)_file_cont.Length)
                                    {
                                        throw new Exception("object data out of range");
                                    }
                                    EnsureAvailable(count * 2 * _offsetRefSize);
                                    List<ulong> valueRefs = new List<ulong>((int)count);
                                    List<ulong> keyRefs = new List<ulong>((int)count);
                                    for (ulong i = 0uL; i < count; i++)
                                    {
                                        keyRefs.Add(GetVariableLenValue(_offsetRefSize));
                                    }
                                    for (ulong i = 0uL; i < count; i++)
                                    {
                                        valueRefs.Add(GetVariableLenValue(_offsetRefSize));
                                    }
                                    int read_ptr_offset = _read_ptr_offset;
                                    sacb("dict");
                                    for (ulong i = 0uL; i < count; i++)
                                    {
                                        sacb("key");
                                        // Delegate equality is true when iacb was built from this
                                        // instance's xml_iacb, i.e. during XML output; keys then
                                        // skip their own element so a string key becomes
                                        // <key>name</key> rather than a nested string element.
                                        if (iacb == new IACB(xml_iacb))
                                        {
                                            ReadObject((int)keyRefs[(int)i], xml_sacb_key, iacb, xml_eacb_key);
                                        }
                                        else
                                        {
                                            ReadObject((int)keyRefs[(int)i], sacb, iacb, eacb);
                                        }
                                        eacb(null);
                                        ReadObject((int)valueRefs[(int)i], sacb, iacb, eacb);
                                    }
                                    _read_ptr_offset = read_ptr_offset;
                                    break;
                                }
                        }
                        break;
                    }
            }
            // Removing the index after its children allows the same object to appear again later
            // in the walk.
            _objectsInProgress.Remove(offset);
            eacb(null);
        }

        /// <summary>
        /// Writes an XML property list with tab indentation: declaration, doctype, plist element
        /// with version 1.0, then the top object.
        /// </summary>
        private void ToXML(Stream stream)
        {
            if (_file_cont == null)
            {
                throw new Exception("No binary plist file loaded");
            }
            writter = new XmlTextWriter(stream, Encoding.UTF8);
            writter.Formatting = Formatting.Indented;
            writter.Indentation = 1;
            writter.IndentChar = '\t';
            writter.WriteStartDocument();
            writter.WriteDocType("plist", "-//Apple//DTD PLIST 1.0//EN", "http://www.apple.com/DTDs/PropertyList-1.0.dtd", null);
            writter.WriteStartElement("plist");
            writter.WriteStartAttribute("version");
            writter.WriteString("1.0");
            writter.WriteEndAttribute();
            ReadObject((int)_topObject, xml_sacb, xml_iacb, xml_eacb);
            writter.WriteEndElement();
            writter.WriteEndDocument();
            writter.Flush();
        }

        public void ToXMLFile(string filename)
        {
            Stream stream = new FileStream(filename, FileMode.Create, FileAccess.Write);
            ToXML(stream);
            stream.Close();
        }

        /// <summary>
        /// Renders into a memory stream and reads it back from the start as UTF-8 text.
        /// </summary>
        public string GetXMLString()
        {
            MemoryStream memoryStream = new MemoryStream();
            ToXML(memoryStream);
            memoryStream.Position = 0L;
            StreamReader streamReader = new StreamReader(memoryStream, Encoding.UTF8);
            string result = streamReader.ReadToEnd();
            streamReader.Close();
            return result;
        }

        private void mdi_sacb(object o)
        {
        }

        /// <summary>
        /// Captures the first text that follows a "Metadata" text, Base64-decoding it; data objects
        /// reach iacb as Base64, so this recovers the original bytes.
        /// </summary>
        private void mdi_iacb(object o)
        {
            if (mdi_data == null)
            {
                if (mdi_is_metadata)
                {
                    mdi_data = Convert.FromBase64String((string)o);
                }
                else if ((string)o == "Metadata")
                {
                    mdi_is_metadata = true;
                }
            }
        }

        private void mdi_eacb(object o)
        {
        }

        /// <summary>
        /// Captures the first text that follows a "Path" text.
        /// </summary>
        private void mdi_iacb2(object o)
        {
            if (mdi_path == null)
            {
                if (mdi_is_path)
                {
                    mdi_path = (string)o;
                }
                else if ((string)o == "Path")
                {
                    mdi_is_path = true;
                }
            }
        }

        /// <summary>
        /// Makes two passes: the first finds the Metadata bytes, then Load replaces the parsed
        /// content with that nested plist, and the second pass reads its Path string.
        /// </summary>
        public string MDIGetPath()
        {
            ReadObject((int)_topObject, mdi_sacb, mdi_iacb, mdi_eacb);
            Load(mdi_data);
            ReadObject((int)_topObject, mdi_sacb, mdi_iacb2, mdi_eacb);
            return mdi_path;
        }

        /// <summary>
        /// Domain is always set to null and the return value is always 0; only Path carries a
        /// result.
        /// </summary>
        public static int mdinfo(string filename, out string Domain, out string Path)
        {
            BinaryPlist binaryPlist = new BinaryPlist();
            binaryPlist.Load(filename);
            Domain = null;
            Path = binaryPlist.MDIGetPath();
            return 0;
        }

        /// <summary>
        /// Converts the plist in ptr to UTF-8 XML bytes and returns their count; if Load fails,
        /// GetXMLString throws through ToXML.
        /// </summary>
        public static int bplist2xml(byte[] ptr, int len, out byte[] xml, bool useOpenStepEpoch)
        {
            BinaryPlist binaryPlist = new BinaryPlist();
            binaryPlist.Load(ptr);
            string xmlString = binaryPlist.GetXMLString();
            xml = Encoding.UTF8.GetBytes(xmlString);
            return xml.Length;
        }

        /// <summary>
        /// Same conversion as the byte-array overload, but the plist is read from a file.
        /// </summary>
        public static int bplist2xml(string filename, out byte[] xml, bool useOpenStepEpoch)
        {
            BinaryPlist binaryPlist = new BinaryPlist();
            binaryPlist.Load(filename);
            string xmlString = binaryPlist.GetXMLString();
            xml = Encoding.UTF8.GetBytes(xmlString);
            return xml.Length;
        }
    }
}
