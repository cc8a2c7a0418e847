/*
 * Represents one device backup folder on disk and turns it into a browsable tree with one root
 * node per domain. Instances are cached in a static list and looked up by device ID or by folder
 * path, so every caller asking for the same key shares one object and its parsed state. Parsing
 * reads the manifest plist for device details and encryption data, asks for a password through a
 * dialog when the backup is encrypted, then reads the file records and groups the files that exist
 * under their domain roots. The asynchronous entry points do this work on a new thread, optionally
 * running an external backup tool first while a timer polls the backup folder to show progress,
 * and report the result through the completion delegate. The _gettingInfo flag makes any second
 * parse or backup request return at once while one is underway.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Collections.Generic;
using System.Threading;
using Selmelin;
using iExplorer.Backup_Management;
using iExplorer.Backup_Management.Encryption;

namespace iExplorer
{
	class MPDeviceBackup
	{
        private string _deviceID;
        private string _deviceName;
        /// <summary>
        /// Stays at the DateTime default until _ParseAtBasePath finds a backup date in the
        /// manifest's Lockdown section.
        /// </summary>
        private DateTime _lastBackupDate;
        private string _phoneNumber;
        /// <summary>
        /// Cached answer of IsPhoneType; only meaningful once _hasCheckedIfPhoneType is true.
        /// </summary>
        private bool _isPhoneType;
        private bool _hasCheckedIfPhoneType;
        private string _productType;
        private string _productVersion;
        private string _error;
        /// <summary>
        /// Nullable, but it starts as false and the code here only ever assigns true, so
        /// IsEncrypted's .Value finds a value in every path shown.
        /// </summary>
        private bool? _isEncrypted = false;
        /// <summary>
        /// Raw bytes decoded from the manifest's base64 BackupKeyBag entry; handed to the password
        /// dialog, and its presence separates ExistsEncrypted from Encrypted_iOS3.
        /// </summary>
        private byte[] _backupKeyBag;
        /// <summary>
        /// Null means ParseBasicManifestInfo has not run yet; an empty string means it ran (or
        /// failed) without finding a name, which stops ShortDisplayName from reading the manifest
        /// again.
        /// </summary>
        private string _savedParsedShortDisplayName;

        /// <summary>
        /// Process-wide cache shared by both lookup paths, created lazily on the first lookup.
        /// Nothing here removes entries, so it grows with each distinct device ID or path
        /// requested.
        /// </summary>
        private static List<MPDeviceBackup> g_backups;

        /// <summary>
        /// If user has elected 'refresh backup', refresh once and don't
        /// ask them again for this device while the app is running.
        /// </summary>
        private bool _queryUserToRefresh = true;

        /// <summary>
        /// Null for instances created by device ID until a parse succeeds; _ParseAtBasePath reads
        /// its folder name and then overwrites it with the parsed location.
        /// </summary>
        public string _fullPath;
        /// <summary>
        /// Parent folder of the backup; _BeginBackground overwrites it so the worker thread knows
        /// where to parse.
        /// </summary>
        private string _basePath;
        /// <summary>
        /// Replaced wholesale only at the end of a successful parse, so lookups made before then
        /// see an empty list and return null or false.
        /// </summary>
        private List<MPDeviceBackupNode> _domainRoots;
        /// <summary>
        /// Set by the async entry points and invoked once from the worker thread when the work
        /// ends.
        /// </summary>
        private MPDeviceBackupDelegate _completionDelegate;

        /// <summary>
        /// Private so that instances come only from the cached lookups, keeping one object per
        /// device ID or per path.
        /// </summary>
        private MPDeviceBackup(string deviceID)
        {
            _deviceID = deviceID;
            _domainRoots = new List<MPDeviceBackupNode>();
        }

        /// <summary>
        /// Returns the cached instance for this ID, creating one with no path if none matches.
        /// </summary>
        public static MPDeviceBackup GetBackup(string deviceID)
        {
            return BackupWithDeviceID(deviceID);
        }

        /// <summary>
        /// Matches on exact string equality of _fullPath, so differently spelled paths for one
        /// folder create separate instances. An instance made by GetBackup has a null path until
        /// parsed and is not found here. When the folder name yields no device ID, null is returned
        /// and nothing is cached.
        /// </summary>
        public static MPDeviceBackup GetBackupWithPath(string fullPath)
        {
            MPDeviceBackup existing = null;
            if (g_backups == null)
                g_backups = new List<MPDeviceBackup>();
            foreach (MPDeviceBackup backup in g_backups) {
                if (backup._fullPath == fullPath) {
                    existing = backup;
                    break;
                }
            }
            if (existing == null) {
                string deviceID = DeviceIDFromFullPath(fullPath);
                if (deviceID != null) {
                    existing = new MPDeviceBackup(deviceID);
                    // For a path such as C:\B\<40-character ID> the base path is C:\B.
                    existing._basePath = Path.GetDirectoryName(fullPath);
                    existing._fullPath = fullPath;
                    g_backups.Add(existing);
                }
            }
            return existing;
        }

        /// <summary>
        /// Returns false at the first character that is not an ASCII digit or ASCII letter of
        /// either case; an empty string has no such character and returns true.
        /// </summary>
        public static bool IsHexString(string str)
        {
            int len = str.Length;
            for (int i = 0; i < len; i++) {
                char c = str[i];
                if (((c >= '0') && (c <= '9')) ||
                    ((c >= 'a') && (c <= 'z')) ||
                    ((c >= 'A') && (c <= 'Z'))) {
                    continue;
                }
                else {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Only the last path component is checked. A name of exactly 40 qualifying characters is
        /// returned whole; a longer name such as the ID followed by "-copy" returns its first 40
        /// characters; a shorter name, or a path ending in a separator (empty component), returns
        /// null.
        /// </summary>
        public static string DeviceIDFromFullPath(string fullPath)
        {
            string lastPathComponent = Path.GetFileName(fullPath);
            if (lastPathComponent.Length == 40) {
                if (IsHexString(lastPathComponent)) {
                    return lastPathComponent;
                }
            }
            else if (lastPathComponent.Length > 40) {
                string assumedDeviceIDBit = lastPathComponent.Substring(0, 40);
                if (IsHexString(assumedDeviceIDBit)) {
                    return assumedDeviceIDBit;
                }
            }
            return null;
        }

        /// <summary>
        /// With no argument it scans the per-user application-data backup folder. A child folder is
        /// listed only if its name yields a device ID and it contains Manifest.plist; a missing
        /// base folder gives an empty array.
        /// </summary>
        public static string[] GetValidBackupPaths(string basePath = null)
        {
            var rslt = new List<string>();
            if (basePath == null) {
                basePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                basePath = Path.Combine(basePath, @"Apple Computer\MobileSync\Backup");
            }
            if (Directory.Exists(basePath)) {
                string[] children = Directory.GetDirectories(basePath);
                foreach (string fileName in children) {
                    string fullPath = Path.Combine(basePath, fileName);
                    string deviceID = DeviceIDFromFullPath(fullPath);
                    if (deviceID != null) {
                        string manifestPath = Path.Combine(fullPath, "Manifest.plist");
                        if (File.Exists(manifestPath)) {
                            rslt.Add(fullPath);
                        }
                    }
                }
            }
            return rslt.ToArray();
        }

        /// <summary>
        /// Determines if the backup exists in the standard iTunes backup folder
        /// </summary>
        /// <returns></returns>
        public DeviceBackupState DoesiTunesBackupExist() {
            string fullPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            fullPath = Path.Combine(fullPath, @"Apple Computer\MobileSync\Backup");
            fullPath = Path.Combine(fullPath, this.DeviceID);
            if (!Directory.Exists(fullPath)) {
                return DeviceBackupState.NoneOrICloud;
            }
            string manifestPath = System.IO.Path.Combine(fullPath, "Manifest.plist");
            if (File.Exists(manifestPath)) {
                if (this.IsEncrypted) {
                    if (_backupKeyBag != null) {
                        return DeviceBackupState.ExistsEncrypted;
                    }
                    return DeviceBackupState.Encrypted_iOS3;
                }
                return DeviceBackupState.ExistsNotEncrypted;
            }
            return DeviceBackupState.Damaged;
        }

        /// <summary>
        /// Same folder that GetValidBackupPaths defaults to and that the backup progress polling
        /// reads.
        /// </summary>
        public static string DefaultBasePath
        {
            get
            {
                string basePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                basePath = Path.Combine(basePath, @"Apple Computer\MobileSync\Backup");
                return basePath;
            }
        }

        /// <summary>
        /// Runs on the caller's thread and returns at once, without parsing, if another parse or
        /// backup is in progress. The parse result is dropped, so callers check IsParsed to learn
        /// whether it worked.
        /// </summary>
        public void ParseNow(string basePath)
		{
			if (_gettingInfo)
				return;
            _gettingInfo = true;
            _ParseAtBasePath(basePath);
            _gettingInfo = false;
		}

        /// <summary>
        /// _DoBackupAtBasePath either returns true or throws; a throw skips the parse and leaves
        /// this method by exception.
        /// </summary>
        private void BackupAndParseNow(string basePath)
        {
            if (_gettingInfo)
                return;
            _gettingInfo = true;
            _DoBackupAtBasePath(basePath);
            _ParseAtBasePath(basePath);
            _gettingInfo = false;
        }

        /// <summary>
        /// The busy flag is set before the thread starts, so a second call returns immediately
        /// without replacing the delegate. The delegate is called without a null check and on the
        /// worker thread, so it must not be null.
        /// </summary>
        public void ParseAsync(string basePath, MPDeviceBackupDelegate del)
        {
            if (_gettingInfo)
                return;
            _gettingInfo = true;
            _completionDelegate = del;
            _BeginBackground(basePath, false);
        }

        /// <summary>
        /// Same as ParseAsync, except the worker thread runs the external backup tool before
        /// parsing.
        /// </summary>
        public void BackupAndParseAsync(string basePath, MPDeviceBackupDelegate del)
        {
            if (_gettingInfo)
                return;
            _gettingInfo = true;
            _completionDelegate = del;
            _BeginBackground(basePath, true);
        }

        /// <summary>
        /// Becomes true after the first successful _ParseAtBasePath; nothing here sets it back.
        /// </summary>
        public bool IsParsed {
            get { return _finishedParse; }
        }

		public string DeviceID {
			get { return _deviceID; }
		}

		public string DeviceName {
			get { return _deviceName; }
		}

		public DateTime LastBackupDate {
			get { return _lastBackupDate; }
		}

		public string PhoneNumber {
			get {
                return _phoneNumber; }
		}

        /// <summary>
        /// Computed once and cached, so a later full parse does not change the answer. A device
        /// counts as a phone when it has a non-empty phone number, or when its product type
        /// contains "phone" in any letter case.
        /// </summary>
        public bool IsPhoneType {
            get {
                if (!_hasCheckedIfPhoneType) {
                    // This gets displayname only because it does the lazy parse of the info
                    var _ = this.ShortDisplayName;
                    // Reading ShortDisplayName fills _phoneNumber and _productType from the
                    // manifest if no earlier read has.
                    if (_phoneNumber != null && _phoneNumber.Length > 0) {
                        _isPhoneType = true;
                    } else if (_productType != null && _productType.ToLower().Contains("phone")) {
                        _isPhoneType = true;
                    }
                    _hasCheckedIfPhoneType = true;
                }
                return _isPhoneType;
            }
        }

		public string ProductType {
			get { return _productType; }
		}

		public string ProductVersion { 
			get { return _productVersion; }
		}

		public string ErrorMessage {
			get { return _error; }
		}

        /// <summary>
        /// Reflects only what ParseBasicManifestInfo found in the manifest; false before any
        /// manifest read.
        /// </summary>
        public bool IsEncrypted {
            get {
                return _isEncrypted.Value;
            }
        }

        /// <summary>
        /// Returns null when the domain is unknown, the path is not found, the item is a file, or
        /// it has no children array; otherwise child names in the node's own order. Domain names
        /// are matched by exact string equality.
        /// </summary>
        public string[] ItemChildren(string path, string domain)
        {
            MPDeviceBackupNode domainRoot = null;
            foreach (MPDeviceBackupNode node in _domainRoots)
            {
                if (node.DomainName == domain)
                {
                    domainRoot = node;
                    break;
                }
            }
            if (domainRoot == null)
            {
                return null;
            }
            MPDeviceBackupNode itemInDomain = domainRoot.ChildWithPath(path);
            if (itemInDomain == null)
            {
                return null;
            }
            if (!itemInDomain.IsFolder)
            {
                return null;
            }
            MPDeviceBackupNode[] arry = itemInDomain.Children;
            if (arry == null)
            {
                return null;
            }
            List<string> childNames = new List<string>(arry.Length);
            foreach (MPDeviceBackupNode item in arry)
            {
                childNames.Add(item.Name);
            }
            return childNames.ToArray();
        }

        /// <summary>
        /// Returns false for an unknown domain or path as well as for a file, so false does not
        /// distinguish a missing item from a file.
        /// </summary>
        public bool IsItemFolder(string path, string domain)
        {
			MPDeviceBackupNode domainRoot = null;
            foreach (MPDeviceBackupNode node in _domainRoots)
            {
                if (node.DomainName == domain)
                {
                    domainRoot = node;
                    break;
                }
            }
            if (domainRoot == null)
            {
                return false;
            }
            MPDeviceBackupNode itemInDomain = domainRoot.ChildWithPath(path);
            if (itemInDomain == null)
            {
                return false;
            }
            return itemInDomain.IsFolder;
        }

        /// <summary>
        /// Returns null for an unknown item; encrypted items give the decrypted copy's path rather
        /// than the raw backup file.
        /// </summary>
        public string ItemLocalPath(string path, string domain)
        {
            MPDeviceBackupNode node = this.FindNode(path, domain);
            if (node == null) {
                return null;
            }
            // If the item is encrypted, then return the decrypted version
            if (node.EncryptionKey != null) {
                return node.DecryptedFilePath;
            }
            return node.LocalPath;
        }

        /// <summary>
        /// Null when the item is missing or its length is unknown; a known length is returned as
        /// ulong.
        /// </summary>
        public ulong? ItemFileLength(string path, string domain)
        {
            MPDeviceBackupNode node = this.FindNode(path, domain);
            if (node == null) {
                return null;
            }
            long? fileLength = node.FileLength;
            return fileLength != null ? (ulong)(fileLength ?? 0) : (ulong?) null;
        }

        /// <summary>
        /// Shared lookup for ItemLocalPath and ItemFileLength; the first domain root with an equal
        /// name wins, and before a parse the list is empty so this returns null.
        /// </summary>
        private MPDeviceBackupNode FindNode(string path, string domain)
        {
            MPDeviceBackupNode domainRoot = null;
            foreach (MPDeviceBackupNode node in _domainRoots) {
                if (node.DomainName == domain) {
                    domainRoot = node;
                    break;
                }
            }
            if (domainRoot == null) {
                return null;
            }
            return domainRoot.ChildWithPath(path);
        }

        /// <summary>
        /// After a parse the names come out in CompareDomainRoots order, with non-app domains
        /// first.
        /// </summary>
        public string[] DomainNames()
        {
            var rslt = new List<string>(_domainRoots.Count);
            foreach (MPDeviceBackupNode node in _domainRoots)
            {
                rslt.Add(node.DomainName);
            }
            return rslt.ToArray();
        }

        public MPDeviceBackupNode DomainRootNode(string domainName)
        {
            foreach (MPDeviceBackupNode node in _domainRoots)
            {
                if (node.DomainName == domainName)
                {
                    return node;
                }
            }
            return null;
        }

        /// <summary>
        /// Status entry shown while the backup tool runs; progress updates replace it and
        /// HandleProcessEnd removes it.
        /// </summary>
        private MPStatusManager.MPStatusItem _currentStatusItem;
        /// <summary>
        /// Busy flag set by the public entry points and cleared when their work finishes.
        /// </summary>
        private bool _gettingInfo;
        private bool _finishedParse;

        /// <summary>
        /// Lighter manifest read used before or instead of a full parse. It stores the phone
        /// number, product type, encryption flag and key bag, and builds the saved display name;
        /// the device name only feeds that display name and is not stored in _deviceName. It reads
        /// from _fullPath, so a null path makes Path.Combine throw; any exception is written to the
        /// console and leaves the display name empty.
        /// </summary>
        void ParseBasicManifestInfo() {
            try {
                string deviceName = null;
                string phoneNumber = null;
                string productType = null;

                string filePath = System.IO.Path.Combine(this._fullPath, "Manifest.plist");

                string plistContents = PropertyListUtils.GetPListContentsAsXML(filePath);
                var sr = new System.IO.StringReader(plistContents);
                xdict plistDict = xdict.open(sr);
                if (plistDict != null) {
                    Dictionary<string, object> dict2 = plistDict.toDictionary();

                    // Process the information:
                    foreach (var item in dict2) {
                        if (item.Key == "Lockdown") {
                            // A Lockdown value that is not a dict throws here and ends in the
                            // catch below.
                            dict d = (dict)item.Value;
                            string[] keys = d.key;
                            object[] items = d.Items;
                            for (int i = 0; i < keys.Length; i++) {
                                string key = keys[i];
                                switch (key) {
                                case "Device Name":
                                case "DeviceName":
                                    deviceName = items[i].ToString();
                                    break;
                                case "Phone Number":
                                case "PhoneNumber":
                                    phoneNumber = items[i].ToString();
                                    this._phoneNumber = phoneNumber;
                                    break;
                                case "Last Backup Date":
                                case "LastBackupDate":
                                    var value = items[i].ToString();
                                    break;
                                case "Product Type":
                                case "ProductType":
                                    productType = items[i].ToString();
                                    this._productType = productType;
                                    break;
                                case "Product Version":
                                case "ProductVersion":
                                    var value2 = items[i].ToString();
                                    break;
                                default:
                                    break;
                                }
                            }
                        }
                        else if (item.Key == "IsEncrypted") {
                            // Encryption is accepted either as a plist boolean that is true or as
                            // the string "1"; any other value leaves the flag unchanged.
                            pboolean e = item.Value as pboolean;
                            if (e != null && e.Value) {
                                _isEncrypted = true;
                            }
                            else if (item.Value is string && ((string)item.Value) == "1") {
                                _isEncrypted = true;
                            }
                        }
                        else if (item.Key == "BackupKeyBag") {
                            // Text that is not valid base64 throws FormatException, which lands in
                            // the catch below.
                            _backupKeyBag = Convert.FromBase64String((string)item.Value);
                        }
                    }

                    // The display name is chosen by priority: device name, then phone number, then
                    // product type plus device ID, else empty.
                    if (deviceName != null) {
                        this._savedParsedShortDisplayName = deviceName;
                    }
                    else if (phoneNumber != null) {
                        this._savedParsedShortDisplayName = phoneNumber;
                    }
                    else if (productType != null) {
                        string productName = productType;
                        // product type might be something like:  N90,8C123, strip out the stuff after the comma
                        int commaIndex = productName.IndexOf(',');
                        // For a product type "AB3,1" this keeps "AB3", giving "AB3 " followed by
                        // the device ID; with no comma the whole type is kept.
                        if (commaIndex >= 0 && commaIndex < productType.Length) {
                            productName = productName.Substring(0, commaIndex);
                        }
                        this._savedParsedShortDisplayName = productName + " " + this._deviceID;
                    }
                    else {
                        this._savedParsedShortDisplayName = "";
                    }
                }
            }
            catch (Exception e) {
                Console.Out.WriteLine("Agh exception: {0}", e);
                this._savedParsedShortDisplayName = "";
            }
        }

        /// <summary>
        /// Fields set by a full parse are preferred; otherwise the manifest is read once, and the
        /// device ID is the last fallback. After the lazy read fills _phoneNumber or _productType,
        /// later calls return early from the checks above without using the saved name.
        /// </summary>
        public string ShortDisplayName {
            get {
                if (_deviceName != null)
                    return _deviceName;
                if (_phoneNumber != null)
                    return _phoneNumber;
                if (_productType != null) {
                    // product type might be something like:  N90,8C123, strip out the stuff after the comma
                    string productName = _productType;
                    int commaIndex = productName.IndexOf(',');
                    if (commaIndex >= 0 && commaIndex < productName.Length) {
                        productName = productName.Substring(0, commaIndex);
                    }
                    return productName + " " + _deviceID;
                }

                if (this._savedParsedShortDisplayName == null) {
                    ParseBasicManifestInfo();
                }
                // An empty saved name means nothing usable was found, so the raw device ID is
                // shown.
                if (this._savedParsedShortDisplayName != null && this._savedParsedShortDisplayName != "") {
                    return this._savedParsedShortDisplayName;
                }
                
                return _deviceID;
            }
        }

        /// <summary>
        /// Works on the list passed in rather than _domainRoots, so a parse builds its new tree
        /// aside and swaps it in only on success. A missing domain gets a new folder root at "/".
        /// </summary>
        private MPDeviceBackupNode GetDomainRootNode(string domainName, List<MPDeviceBackupNode> domainRoots)
        {
            MPDeviceBackupNode domainRoot = null;

            foreach (MPDeviceBackupNode node in domainRoots)
			{
				if (node.DomainName == domainName)
				{
                    domainRoot = node; break;
				}
            }
            if (domainRoot == null)
            {
				domainRoot = new MPDeviceBackupNode(domainName, "/", true, null, null, null);
                domainRoots.Add(domainRoot);
            }
            return domainRoot;
        }

        /// <summary>
        /// The parsed folder is basePath joined with the folder name from _fullPath when one is
        /// known, otherwise with the device ID. Any false return leaves the previous tree, path and
        /// parsed state untouched; the tree built so far is discarded.
        /// </summary>
        private bool _ParseAtBasePath(string basePath)
        {
            BackupDecryptor decryptor = null;
            // For _fullPath C:\Old\<ID>-copy and basePath D:\New, this gives D:\New\<ID>-copy.
            string backupPath = this._fullPath != null
                ? System.IO.Path.Combine(basePath, System.IO.Path.GetFileName(this._fullPath))
                : System.IO.Path.Combine(basePath, _deviceID);
            if (this._savedParsedShortDisplayName == null) {
                // ParseBasicManifestInfo reads from _fullPath, so it is pointed at the folder
                // being parsed for the call and restored afterwards.
                string savedFullPath = this._fullPath;
                this._fullPath = backupPath;
                ParseBasicManifestInfo();
                this._fullPath = savedFullPath;
            }
            if (this._isEncrypted.GetValueOrDefault()) {
                // A cancelled or rejected password makes the whole parse fail.
                decryptor = this.GetBackupDecryptor();
                if(decryptor == null) {
                    return false;
                }
            }
            // A null record list means the file records could not be read, and the parse fails.
            mbdbdump.mbdb.MBFileRecord[] items = mbdbdump.mbdb.ReadBackup(backupPath, false, false);
            if (items == null) {
                return false;
            }
            var domainRoots = new List<MPDeviceBackupNode>();
            foreach (var item in items)
            {
                // Each record's key names a file inside the backup folder; records whose file is
                // absent on disk are skipped, so the tree lists only files present.
                string fullPath = System.IO.Path.Combine(backupPath, item.key);
                if (System.IO.File.Exists(fullPath))
                {
                    MPDeviceBackupNode domainRoot = this.GetDomainRootNode(item.Domain, domainRoots);
                    domainRoot.AddFileChildWithPath(item.Path, fullPath, item.EncryptionKey, decryptor);
                }
            }
            domainRoots.Sort(CompareDomainRoots);

            // get additional info
            string deviceName = null;
            string phoneNumber = null;
            string backupDate = null;
            string productType = null;
            string productVersion = null;

            // The manifest is read again here, this time for the Lockdown fields stored by a full
            // parse; a conversion failure fails the whole parse.
            BinaryPlist parser = new BinaryPlist();
            parser.Load(System.IO.Path.Combine(backupPath, "Manifest.plist"));
            string res = null;
            try
            {
                res = parser.GetXMLString();
            }
            catch (Exception)
            {
                return false;
            }
            System.IO.TextReader textReader = new System.IO.StringReader(res);

            var plistDict = xdict.open(textReader);
            if (plistDict != null)
            {
                Dictionary<string, object> dict2 = plistDict.toDictionary();

                // Process the information:
                foreach (var item in dict2)
                {
                    if (item.Key == "Lockdown")
                    {
                        dict d = (dict)item.Value;
                        string[] keys = d.key;
                        object[] items1 = d.Items;
                        for (int i = 0; i < keys.Length; i++)
                        {
                            string key = keys[i];
                            switch (key)
                            {
                                case "Device Name":
                                case "DeviceName":
                                    deviceName = items1[i].ToString();
                                    break;
                                case "Phone Number":
                                case "PhoneNumber":
                                    phoneNumber = items1[i].ToString();
                                    break;
                                case "Last Backup Date":
                                case "LastBackupDate":
                                    backupDate = items1[i].ToString();
                                    break;
                                case "Product Type":
                                case "ProductType":
                                    productType = items1[i].ToString();
                                    break;
                                case "Product Version":
                                case "ProductVersion":
                                    productVersion = items1[i].ToString();
                                    break;
                                default:
                                    break;
                            }
                        }
                        // Only the Lockdown entry is read; the loop stops as soon as it has been
                        // handled.
                        break;
                    }
                }
                // Each field is overwritten only when present, so values from an earlier manifest
                // read survive when a key is absent.
                if (deviceName != null) {
                    this._deviceName = deviceName;
                }
                if (phoneNumber != null) {
                    this._phoneNumber = phoneNumber;
                }
                if (productType != null) {
                    this._productType = productType;
                }
                if (productVersion != null) {
                    this._productVersion = productVersion;
                }
                if (backupDate != null) {
                    // DateTime.Parse uses the current culture and throws on text it cannot parse,
                    // in which case none of the assignments below run.
                    this._lastBackupDate = DateTime.Parse(backupDate);
                }
            }
            // _fullPath is reset to basePath joined with the backup folder name. This keeps any
            // extra text after the 40-character ID in the folder name.
            this._fullPath = backupPath;
            // The new tree becomes visible only now, after every step above has succeeded.
            this._domainRoots = domainRoots;
            this._finishedParse = true;
            return true;
        }

        /// <summary>
        /// Matches the device ID by exact string equality; a new instance has no path until a parse
        /// sets one.
        /// </summary>
        private static MPDeviceBackup BackupWithDeviceID(string deviceID)
        {
            MPDeviceBackup existing = null;
            if (g_backups == null)
                g_backups = new List<MPDeviceBackup>();
            foreach (MPDeviceBackup backup in g_backups) {
                if (backup.DeviceID == deviceID) {
                    existing = backup;
                    break;
                }
            }
            if (existing == null) {
                existing = new MPDeviceBackup(deviceID);
                g_backups.Add(existing);
            }
            return existing;
        }
		
		/// <summary>
		/// NotStarted is set before the tool launches, Running after the first observed progress,
		/// and Ended once by HandleProcessEnd; Ended also tells the timer to stop and blocks later
		/// status changes.
		/// </summary>
		private enum BackupProcessStatus
		{
			NotStarted,
			Running,
			Ended,
		}
		
		private BackupProcessStatus _backupProcessStatus;
		private string _backupStatusText;
		private Process _backupProcess;
		/// <summary>
		/// Highest count of changed Snapshot files seen so far; progress is only reported when it
		/// grows.
		/// </summary>
		private int _backupProcessLastModifyCount;
		private System.Timers.Timer _fileModTimer;
		/// <summary>
		/// UTC baseline from before the tool starts; files written later count as progress.
		/// </summary>
		private DateTime _backupProcessLastModifyDateTime;
		
		private bool _DoBackupAtBasePath(string basePath)
		{
			// We hard-code the path here since no external
			// backup program should be hosting our software.
            string backupAppPath = @"Apple\Mobile Device Support\AppleMobileBackup.exe";
			// The tool is looked for in four program-file folders in order. If none has it, a log
			// entry is written and the last candidate is still used, so Process.Start fails and
			// the catch below handles it.
			string executablePath = Path.Combine(
				Environment.GetFolderPath(
				Environment.SpecialFolder.CommonProgramFilesX86), backupAppPath);
			if (!File.Exists(executablePath)) {
				executablePath = Path.Combine(
					Environment.GetFolderPath(
					Environment.SpecialFolder.CommonProgramFiles), backupAppPath);
				if (!File.Exists(executablePath)) {
					executablePath = Path.Combine(
						Environment.GetFolderPath(
						Environment.SpecialFolder.ProgramFilesX86), backupAppPath);
					if (!File.Exists(executablePath)) {
						executablePath = Path.Combine(
							Environment.GetFolderPath(
							Environment.SpecialFolder.ProgramFiles), backupAppPath);
						if (!File.Exists(executablePath)) {
							TorriVo.LogViewer.LogEvent("While performing backup, AppleMobileBackup could not be found");
						}
					}
				}
			}
				
			try {
				// Quote and backslash characters are removed and the ID is wrapped in quotes so it
				// stays one argument; for an ID abc the value is "abc", and a null ID becomes an
				// empty quoted argument.
				string quotedDeviceID = "\"" + (this._deviceID ?? "").Replace("\"", "").Replace("\\", "") + "\"";
				// The same quoted ID fills both placeholders, so target and source are the same
				// device.
				string backupArguments = string.Format("--backup --target {0} --source {0}", quotedDeviceID);
				ProcessStartInfo startInfo = new ProcessStartInfo();
				startInfo.FileName = executablePath;
				startInfo.Arguments = backupArguments;
				// Redirecting output requires UseShellExecute to be false and makes the
				// asynchronous line reading below possible without a console window.
				startInfo.RedirectStandardOutput = true;
				startInfo.RedirectStandardError = true;
				startInfo.UseShellExecute = false;
				startInfo.CreateNoWindow = true;
			
				// now start the damn process
				_backupProcessStatus = BackupProcessStatus.NotStarted;
				_backupStatusText = "Starting backup...";
				// Shown until the first progress tick or the end of the process replaces or
				// removes it.
				_currentStatusItem = MPStatusManager.CreateIndefiniteItem(_backupStatusText);
				
				// Look for the most recently modified file in the backup directory.
				// Any changes that occur after the backup starts will show progress.
				FindMostRecentFileModified();
			
				// The baseline above is taken before this launch so that every file the tool
				// writes afterwards counts as progress.
				_backupProcess = Process.Start(startInfo);
				_backupProcess.ErrorDataReceived += new DataReceivedEventHandler(ErrorReceivedEventHandler);
				_backupProcess.OutputDataReceived += new DataReceivedEventHandler(DataReceivedEventHandler);
				_backupProcess.Exited += new EventHandler(ExitEventHandler);
				_backupProcess.BeginOutputReadLine();
				_backupProcess.BeginErrorReadLine();
				
				// The timer ticks every 2.5 seconds and polls the Snapshot folder for changes,
				// since the tool's output carries no progress.
				_fileModTimer = new System.Timers.Timer(2500.0);
                _fileModTimer.Elapsed += new System.Timers.ElapsedEventHandler(TimerUpdateFile);
                _fileModTimer.Start();

				// Blocks the calling thread, which is the worker thread in the async path or the
				// caller in BackupAndParseNow. HandleProcessEnd is called directly afterwards so
				// end handling happens even if no Exited event arrives; its Ended check makes a
				// second call harmless.
				_backupProcess.WaitForExit();
				HandleProcessEnd();
				return true;
            }
            catch (Exception e) {
				TorriVo.LogViewer.LogEvent("Backup error -- " + e.ToString());
                // The original exception is logged and then replaced with a generic one. Callers
                // get no return value of false on failure; _BackgroundBackupAndParse catches the
                // exception and reports it through its error branch.
                throw new Exception("Device backup failed.");
			}
		}
		
		/// <summary>
		/// Error lines are read and discarded; draining the redirected stream keeps the tool from
		/// blocking on a full pipe.
		/// </summary>
		public void ErrorReceivedEventHandler(object sender, DataReceivedEventArgs e)
		{
        }

		/// <summary>
		/// May run on a different thread than the one waiting on the process, which is why
		/// HandleProcessEnd takes the lock.
		/// </summary>
		public void ExitEventHandler(object sender,EventArgs e)
		{
            HandleProcessEnd();
        }
		
		/// <summary>
		/// Output lines are read and discarded, for the same reason as the error stream.
		/// </summary>
		public void DataReceivedEventHandler(object sender,DataReceivedEventArgs e)
		{
        }
		
		/// <summary>
		/// Sets the baseline to the newest UTC write time among files directly inside the device's
		/// folder, without looking into subfolders, and resets the progress count. When the folder
		/// does not exist the baseline stays at DateTime.MinValue, so every Snapshot file found
		/// later counts as changed.
		/// </summary>
		private void FindMostRecentFileModified()
		{
			// There is an arbitrarily-named folder in the backup.  This is the
			// device id.  We get the backup path for the device itself.
			string backupPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
			backupPath = System.IO.Path.Combine(backupPath, @"Apple Computer\MobileSync\Backup");
			backupPath = System.IO.Path.Combine(backupPath, DeviceID);
			
			_backupProcessLastModifyDateTime = DateTime.MinValue;
			_backupProcessLastModifyCount = 0;
			if(Directory.Exists(backupPath)) {
				foreach (string fileName in Directory.EnumerateFiles(backupPath)) {
					DateTime writeTime = File.GetLastWriteTimeUtc(fileName);
					if (writeTime > _backupProcessLastModifyDateTime) {
						_backupProcessLastModifyDateTime = writeTime;
					}
				}
			}
		}
		
		/// <summary>
		/// Called on each timer tick. It counts Snapshot files written after the baseline and
		/// rebuilds the status entry only when the count grows; for example, three newer files
		/// after a previous count of zero trigger an update.
		/// </summary>
		private void UpdateFileModifyProgress()
		{
			try {
				string backupPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
				backupPath = System.IO.Path.Combine(backupPath, @"Apple Computer\MobileSync\Backup");
				backupPath = System.IO.Path.Combine(backupPath, DeviceID);
				
				// The backup directory maintains a 'Snapshot' subfolder which gets updated
				// on every backup.  This is what we are really looking at.
				backupPath = System.IO.Path.Combine(backupPath, "Snapshot");
			
				if(Directory.Exists(backupPath)) {
					int count = 0;
					foreach (string fileName in Directory.EnumerateFiles(backupPath)) {
						DateTime writeTime = File.GetLastWriteTimeUtc(fileName);
						if (writeTime > _backupProcessLastModifyDateTime) {
							++count;
						}
					}
					if (count > _backupProcessLastModifyCount) {
						_backupProcessLastModifyCount = count;
						bool lockTaken = false;
						try {
	                        Monitor.Enter(this, ref lockTaken);
							// Checked under the lock so a tick that races with the end of the
							// process cannot put a status entry back after HandleProcessEnd
							// removed it.
							if (_backupProcessStatus != BackupProcessStatus.Ended) {
								_backupProcessStatus = BackupProcessStatus.Running;
								MPStatusManager.RemoveItem(_currentStatusItem);
								_currentStatusItem = null;
								_backupStatusText = String.Format("Updating backup, please wait:  {0} files updated", count + _backupProcessLastModifyCount);
								_currentStatusItem = MPStatusManager.CreateIndefiniteItem(_backupStatusText);
							}
	                    }
	                    finally {
	                        if(lockTaken) Monitor.Exit(this);
	                    }
					}
				}
			}
			catch(Exception) {
				// could be a lot of reasons for this so we will not log the error
			}
		}
		
		/// <summary>
		/// Runs on a thread-pool thread every 2.5 seconds. The status is read under the lock; after
		/// the backup has Ended, the first tick stops the timer and releases it instead of polling.
		/// </summary>
		private void TimerUpdateFile(object sender, System.Timers.ElapsedEventArgs e)
		{
			bool proceed = true;
			bool lockTaken = false;
			try {
                Monitor.Enter(this, ref lockTaken);
				if (_backupProcessStatus == BackupProcessStatus.Ended) {
					proceed = false;
				}
            }
            finally {
                if(lockTaken) Monitor.Exit(this);
            }
			if (proceed) {
				UpdateFileModifyProgress();
				return;
			}
			else {
				_fileModTimer.Stop();
                _fileModTimer.Elapsed -= new System.Timers.ElapsedEventHandler(TimerUpdateFile);
                _fileModTimer = null;
			}
		}

        /// <summary>
        /// Can be reached from both the Exited event and the code after WaitForExit, so the Ended
        /// check under the lock makes only the first call do the cleanup. It does not stop the
        /// timer; TimerUpdateFile stops it on its next tick.
        /// </summary>
        private void HandleProcessEnd()
        {
			bool lockTaken = false;
			try {
                Monitor.Enter(this, ref lockTaken);
				if (_backupProcessStatus != BackupProcessStatus.Ended) {
					_backupProcessStatus = BackupProcessStatus.Ended;
					MPStatusManager.RemoveItem(_currentStatusItem);
					_currentStatusItem = null;
					_backupStatusText = null;
					// Removing a new delegate instance works because delegates with the same
					// target and method compare equal.
					_backupProcess.ErrorDataReceived -= new DataReceivedEventHandler(ErrorReceivedEventHandler);
					_backupProcess.OutputDataReceived -= new DataReceivedEventHandler(DataReceivedEventHandler);
					_backupProcess.Exited -= new EventHandler(ExitEventHandler);
					_backupProcess = null;
				}
            }
            finally {
                if(lockTaken) Monitor.Exit(this);
            }
        }

        /// <summary>
        /// The base path is stored in a field because the thread methods take no parameters; each
        /// call starts a new thread.
        /// </summary>
        private void _BeginBackground(string basePath, bool doBackup)
        {
            _basePath = basePath;

            System.Threading.Thread thread;
            if (doBackup) {
                thread = new System.Threading.Thread(_BackgroundBackupAndParse);
            }
            else {
                thread = new System.Threading.Thread(_BackgroundParse);
            }
            thread.Name = "BackupsParseThread";
            thread.Start();
        }

		/// <summary>
		/// The busy flag is cleared before the delegate runs, so the delegate may start another
		/// parse; both callbacks run on this worker thread.
		/// </summary>
		private void _BackgroundParse()
		{
			string status = "Loading backup data.  Please wait.";
			MPStatusManager.SimpleStatusBlock(status, delegate() {
				bool parsed = this._ParseAtBasePath(this._basePath);
                this._gettingInfo = false;
				if (parsed) {
					this._completionDelegate.OnBackupCompleted(this);
				}
				else {
					this._error = "Some error parsing backup";
					this._completionDelegate.OnBackupError(this);
				}
            } );
		}
		
		/// <summary>
		/// A thrown backup error counts as a failed backup, and the parse runs only after a
		/// successful backup.
		/// </summary>
		private void _BackgroundBackupAndParse()
		{
			string status = "Loading backup data.  Please wait.";
			MPStatusManager.SimpleStatusBlock(status, delegate() {
				bool backedup;
				try {
					backedup = this._DoBackupAtBasePath(this._basePath);
				}
				catch (Exception) {
					backedup = false;
				}
				// Starts as true so that a failed backup, which skips parsing, reports the backup
				// message rather than the parse message below.
				bool parsed = true;
				if (backedup) {
					parsed = this._ParseAtBasePath(this._basePath);
				}
                this._gettingInfo = false;
				if (backedup && parsed) {
					this._completionDelegate.OnBackupCompleted(this);
				}
				else {
					if (!parsed) {
						this._error = "Some error parsing backup";
					}
					else {
						this._error = "Some error during backup process";
					}
					this._completionDelegate.OnBackupError(this);
				}
            } );
		}

        /// <summary>
        /// Sort order for domain roots: names without "AppDomain" come before names with it, and
        /// names in the same group compare with string.CompareTo. For example "HomeDomain" sorts
        /// before "MediaDomain", and both sort before "AppDomain-a", which precedes "AppDomain-b".
        /// </summary>
        private static int CompareDomainRoots(MPDeviceBackupNode left, MPDeviceBackupNode right)
        {
            string leftDomain = left.DomainName;
            string rightDomain = right.DomainName;
            bool leftIsAppDomain = leftDomain.Contains("AppDomain");
            bool rightIsAppDomain = rightDomain.Contains("AppDomain");
            if (leftIsAppDomain && !rightIsAppDomain)
            {
                return 1;
            }
            else if (!leftIsAppDomain && rightIsAppDomain)
            {
                return -1;
            }
            return leftDomain.CompareTo(rightDomain);
        }

        /// <summary>
        /// Called from the parsing thread, so the password dialog is run on the application's UI
        /// dispatcher and its result comes back through Invoke. Any result other than Valid shows a
        /// message box and returns null, which makes _ParseAtBasePath fail.
        /// </summary>
        private BackupDecryptor GetBackupDecryptor()
        {
            BackupDecryptor decryptor = new BackupDecryptor();
            Func<BackupDecryptor, byte[], BackupDecryptor.KeybagLoadResult> func = BackupPasswordDialog.PromptForPassword;
            BackupDecryptor.KeybagLoadResult result =
                (BackupDecryptor.KeybagLoadResult)System.Windows.Application.Current.Dispatcher.Invoke(func, decryptor, this._backupKeyBag);
            if(result != BackupDecryptor.KeybagLoadResult.Valid) {
                System.Windows.MessageBox.Show(BackupDecryptor.ErrorMessage(result), "Decryption Failed");
                return null;
            }
            return decryptor;
        }

        /// <summary>
        /// Only the first five values come from DoesiTunesBackupExist; the Confirmed values are not
        /// produced by the code here.
        /// </summary>
        public enum DeviceBackupState {
            /// <summary>
            /// The device has no backup ever or it has moved all backups to iCloud
            /// </summary>
            NoneOrICloud,
            /// <summary>
            /// Looks like the device was backed up, but not any state to be able to recover from.
            /// </summary>
            Damaged,
            /// <summary>
            /// Device encrypted iOS 3 backup, not supported
            /// </summary>
            Encrypted_iOS3,

            /// <summary>
            /// unencrypted backup but let us verify that it looks good for iOS 10
            /// </summary>
            ExistsNotEncrypted,

            /// <summary>
            /// Encrypted backup but let us verify it looks good for us decrypting it
            /// </summary>
            ExistsEncrypted,

            /// <summary>
            /// After an unsuccesful revoer from a damaged state, we can confirm the state
            /// has no backup ever or it has moved all backups to iCloud
            /// </summary>
            ConfirmedNone,

            /// <summary>
            /// After an unsuccesful revoer from a damaged state, we can confirm that
            /// all device backups are on iCloud
            /// </summary>
            ConfirmedICloud,

            /// <summary>
            /// After an unsuccesful revoer from a damaged state, also confirmed the
            /// backup still looks damaged
            /// </summary>
            ConfirmedDamaged,
        }
	}
    
}
