/*
 * Loads an encrypted backup's keybag and uses it to decrypt individual backup files.
 * LoadManifestKeybagData must succeed first. It resets state, parses the TLV-encoded keybag into
 * keybag-wide fields and a dictionary of protection classes, derives a key from the password with
 * PBKDF2, and unwraps each class key with it. DecryptItem then reads an item's key blob, picks its
 * protection class, unwraps the per-file key with that class's unlocked key, and streams the file
 * through AES-CBC into the destination. Parsed and unwrapped keys live in instance fields shared
 * by these steps, so a later load replaces them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;

namespace iExplorer.Backup_Management.Encryption
{
    public partial class BackupDecryptor
    {
        /// <summary>
        /// Tags that belong to a single class record. ParseKeybagData routes any tag in this list
        /// to HandleClassKeyTag, except the first WRAP, which it claims for the keybag itself.
        /// </summary>
        private static String[] classKeyTags = new String[] { ClassKeyTag_Class, ClassKeyTag_Wrap, ClassKeyTag_WrappedKey, ClassKeyTag_KeyType, ClassKeyTag_PublicKey };

        private const String ClassKeyTag_Class = "CLAS";
        private const String ClassKeyTag_Wrap = "WRAP";
        private const String ClassKeyTag_WrappedKey = "WPKY";
        private const String ClassKeyTag_KeyType = "KTYP";
        private const String ClassKeyTag_PublicKey = "PBKY";

        private const String KeybagTag_Version = "VERS";
        private const String KeybagTag_Type = "TYPE";
        private const String KeybagTag_UUID = "UUID";
        private const String KeybagTag_Salt = "SALT";
        private const String KeybagTag_Iterations = "ITER";

        /// <summary>
        /// Keyed by each record's CLAS value. ParseKeybagData fills it, and UnlockWithPassKey later
        /// sets the UnwrappedKey of its records.
        /// </summary>
        private Dictionary<Int32, ProtectionClassInfo> _classKeys = new Dictionary<Int32, ProtectionClassInfo>();
        private Byte[] _uuid;
        private Byte[] _salt;
        /// <summary>
        /// These are nullable so Clear can mark them unset; _wrap being null is also how
        /// ParseKeybagData tells the first WRAP tag from later ones.
        /// </summary>
        private Int32? _iterations;
        private Int32? _wrap;
        private Int32? _type;
        private Int32? _version;

        public enum KeybagLoadResult
        {
            Success = 0,
            InvalidPassword = 1,
            CouldNotReadKeybag = 2
        }

        /// <summary>
        /// Maps a load result to text for the user; Success and any value outside the enum give an
        /// empty string.
        /// </summary>
        public static String ErrorMessage(KeybagLoadResult result)
        {
            switch (result)
            {
                case KeybagLoadResult.InvalidPassword:
                    return "A valid password is required to decrypt the backup";
                case KeybagLoadResult.CouldNotReadKeybag:
                    return "Could not read the backup encryption information";
                case KeybagLoadResult.Success:
                    return "";
                default:
                    return "";
            }
        }

        /// <summary>
        /// A null keybag is reported as unreadable and a null password as invalid, both before any
        /// state is touched. A parse failure of any kind, such as a truncated block or a class
        /// record without CLAS, is logged and becomes CouldNotReadKeybag. An unwrap that fails with
        /// the derived key is read as a wrong password.
        /// </summary>
        public KeybagLoadResult LoadManifestKeybagData(Byte[] keybagData, Byte[] password)
        {
            if (keybagData == null)
            {
                return KeybagLoadResult.CouldNotReadKeybag;
            }
            if (password == null)
            {
                return KeybagLoadResult.InvalidPassword;
            }
            // Reset first so class keys from an earlier keybag or a failed attempt never mix with
            // the new one.
            Clear();

            try
            {
                ParseKeybagData(keybagData);
            }
            catch (Exception e)
            {
                TorriVo.LogViewer.LogEvent(TorriVo.LogLevel.ERROR, "Error parsing backup key bag: " + e.Message);
                return KeybagLoadResult.CouldNotReadKeybag;
            }

            Byte[] passKey = DerivePassKeyFromPassword(password);
            Boolean unlocked = UnlockWithPassKey(passKey);
            if (!unlocked)
            {
                return KeybagLoadResult.InvalidPassword;
            }

            return KeybagLoadResult.Success;
        }

        private void Clear()
        {
            _classKeys = new Dictionary<Int32, ProtectionClassInfo>();
            _uuid = null;
            _salt = null;
            _iterations = null;
            _wrap = null;
            _type = null;
            _version = null;
        }

        /// <summary>
        /// The key blob's first four bytes, read in machine byte order, give the protection class,
        /// and the rest is the wrapped per-file key. A class missing from the dictionary throws
        /// KeyNotFoundException. Any other failure to unwrap throws ArgumentNullException before
        /// either file is opened.
        /// </summary>
        public void DecryptItem(String sourcePath, Byte[] key, String destinationPath)
        {
            var protectionClass = BitConverter.ToInt32(key, 0);

            var persistantKey = key.Skip(4).Take(key.Length - 4).ToArray();

            Byte[] classKey = UnwrapClassKey(protectionClass, persistantKey);
            if (classKey == null)
            {
                throw new ArgumentNullException("key", "Could not unwrap the class key for the item.");
            }

            // The destination is created or truncated only once the key is known, and both streams
            // are closed even if decryption throws.
            using (FileStream inputStream = File.Open(sourcePath, FileMode.Open, FileAccess.Read))
            {
                using (FileStream outputStream = File.Open(destinationPath, FileMode.Create, FileAccess.Write))
                {
                    DecryptAESFile(inputStream, classKey, outputStream);
                }
            }
        }

        /// <summary>
        /// Decrypts with CBC and PKCS7 using a zero-filled 16-byte IV, copying 8 KB at a time until
        /// the crypto stream returns 0; padding is removed on the final read.
        /// </summary>
        private void DecryptAESFile(FileStream inputStream, Byte[] rawKey, FileStream outputStream)
        {
            Byte[] IV = new Byte[16];

            Byte[] buffer = new Byte[8192];
            ICryptoTransform decryptor = GetAES128Algorithm().CreateDecryptor(rawKey, IV);
            using (CryptoStream cryptoStream = new CryptoStream(inputStream, decryptor, CryptoStreamMode.Read))
            {
                Int32 count = cryptoStream.Read(buffer, 0, 8192);
                while (count > 0)
                {
                    outputStream.Write(buffer, 0, count);
                    count = cryptoStream.Read(buffer, 0, 8192);
                }
            }
        }

        private static RijndaelManaged GetAES128Algorithm()
        {
            return new RijndaelManaged
            {
                Padding = PaddingMode.PKCS7,
                Mode = CipherMode.CBC,
                KeySize = 128,
                BlockSize = 128
            };
        }

        /// <summary>
        /// PBKDF2 with HMAC-SHA1, the default for this Rfc2898DeriveBytes constructor, over the
        /// keybag's SALT and ITER values, giving a 32-byte key; ParseKeybagData must have set both.
        /// </summary>
        private Byte[] DerivePassKeyFromPassword(Byte[] password)
        {
            Rfc2898DeriveBytes deriveBytes = new Rfc2898DeriveBytes(password, _salt, _iterations.Value);
            return deriveBytes.GetBytes(32);
        }

        /// <summary>
        /// Bit 2 of a class's Wrap value means its key is RFC 3394-wrapped with the pass key; for
        /// example Wrap = 3 unwraps because 3 &amp; 2 = 2. Otherwise, including a null Wrap, the
        /// stored bytes are used as they are. A CryptographicException ends the loop and returns
        /// false, and classes handled before it keep their unwrapped keys.
        /// </summary>
        private Boolean UnlockWithPassKey(Byte[] passKey)
        {
            if (passKey == null)
            {
                return false;
            }
            foreach (var classKey in _classKeys.Values)
            {
                if (classKey.WrappedKey != null)
                {
                    if ((classKey.Wrap & 2) > 0)
                    {
                        byte[] unwrappedKey = null;
                        try
                        {
                            unwrappedKey = RFC3394.KeyWrapAlgorithm.UnwrapKey(passKey, classKey.WrappedKey);
                        }
                        catch (CryptographicException)
                        {
                            return false;
                        }

                        classKey.UnwrappedKey = unwrappedKey;
                    }
                    else
                    {
                        classKey.UnwrappedKey = classKey.WrappedKey;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// A null UnwrappedKey is treated as a locked class. Keybag version 3 or later with KeyType
        /// 1 goes to the Curve25519 path. Otherwise only a 40-byte persistent key is unwrapped with
        /// RFC 3394, which yields 32 bytes after its 8-byte check block is removed; any other
        /// length returns null.
        /// </summary>
        private Byte[] UnwrapClassKey(Int32 protectionClass, Byte[] persistentKey)
        {
            var classKey = _classKeys[protectionClass];
            if (classKey.UnwrappedKey == null)
            {
                TorriVo.LogViewer.LogEvent(TorriVo.LogLevel.ERROR, String.Format("Could not find key for class: {0}", protectionClass));
                return null;
            }

            // A null _version makes this lifted comparison false, so keybags without VERS take the
            // RFC 3394 path.
            if (_version >= 3 && classKey.KeyType == 1)
            {
                return UnwrapCurve25519(protectionClass, persistentKey);
            }

            if (persistentKey.Length == 40)
            {
                return RFC3394.KeyWrapAlgorithm.UnwrapKey(classKey.UnwrappedKey, persistentKey);
            }
            return null;
        }

        /// <summary>
        /// Logs and returns null, so DecryptItem throws for items of such classes.
        /// </summary>
        private Byte[] UnwrapCurve25519(Int32 protectionClass, Byte[] persistentKey)
        {
            TorriVo.LogViewer.LogEvent(TorriVo.LogLevel.ERROR, "Curve25519 algorithm is not implemented.");
            return null;
        }

        /// <summary>
        /// Walks the blocks in order. The first UUID is the keybag's own. Each later UUID starts a
        /// new class record and stores the one built so far under its CLAS value, so a class tag
        /// before the second UUID throws. A record without CLAS makes .Value throw, and a repeated
        /// CLAS replaces the earlier record.
        /// </summary>
        private void ParseKeybagData(Byte[] keybagData)
        {
            ProtectionClassInfo classInfo = null;
            foreach (var pair in UnpackTLVBlocks(keybagData))
            {
                String tag = pair.tag;
                Byte[] data = pair.data;
                if (tag == KeybagTag_Type)
                {
                    // The top two bits are cleared before the range check, so a raw 0x40000002 is
                    // stored as type 2.
                    this._type = GetIntFromData(data) & 0x3fffffff;
                    if (_type > 3)
                    {
                        throw new Exception(String.Format("Key bag type > 3 : {0}", _type));
                    }
                }
                else if (tag == KeybagTag_UUID)
                {
                    if (_uuid == null)
                    {
                        _uuid = data;
                    }
                    else
                    {
                        if (classInfo != null)
                        {
                            _classKeys[classInfo.ProtectionClass.Value] = classInfo;
                        }
                        classInfo = new ProtectionClassInfo();
                        classInfo.UUID = data;
                    }
                }
                else if (tag == ClassKeyTag_Wrap && !_wrap.HasValue)
                {
                    _wrap = GetIntFromData(data);
                }
                else if (classKeyTags.Contains(tag))
                {
                    if (classInfo == null)
                    {
                        throw new Exception("Class key info is null.");
                    }

                    HandleClassKeyTag(tag, classInfo, data);
                }
                else
                {
                    HandleKeybagTag(tag, data);
                }
            }
            // The last record has no following UUID to store it, so it is stored here.
            if (classInfo != null)
            {
                _classKeys[classInfo.ProtectionClass.Value] = classInfo;
            }
        }

        /// <summary>
        /// Fills the current record; a tag matching no case leaves it unchanged.
        /// </summary>
        private void HandleClassKeyTag(String tag, ProtectionClassInfo classInfo, Byte[] data)
        {
            switch (tag)
            {
                case ClassKeyTag_Class:
                    classInfo.ProtectionClass = GetIntFromData(data);
                    break;

                case ClassKeyTag_Wrap:
                    classInfo.Wrap = GetIntFromData(data);
                    break;

                case ClassKeyTag_WrappedKey:
                    classInfo.WrappedKey = data;
                    break;

                case ClassKeyTag_KeyType:
                    classInfo.KeyType = GetIntFromData(data);
                    break;

                case ClassKeyTag_PublicKey:
                    classInfo.PublicKey = data;
                    break;
            }
        }

        /// <summary>
        /// Only VERS, SALT and ITER are kept; any other keybag-level tag is skipped.
        /// </summary>
        private void HandleKeybagTag(String tag, Byte[] data)
        {
            switch (tag)
            {
                case KeybagTag_Version:
                    _version = GetIntFromData(data);
                    break;

                case KeybagTag_Salt:
                    _salt = data;
                    break;

                case KeybagTag_Iterations:
                    _iterations = GetIntFromData(data);
                    break;
            }
        }

        /// <summary>
        /// Reads exactly four bytes as a big-endian signed integer, so 00 00 27 10 gives 10000; any
        /// other length throws.
        /// </summary>
        private Int32 GetIntFromData(Byte[] data)
        {
            if (data.Length != 4)
            {
                throw new Exception("Could not extract int data.");
            }

            Int32 bigEndianInt = BitConverter.ToInt32(data, 0);
            return IPAddress.NetworkToHostOrder(bigEndianInt);
        }

        /// <summary>
        /// Each block is a 4-byte UTF-8 tag, a 4-byte big-endian length and that many data bytes.
        /// For example "VERS", 00 00 00 04, 00 00 00 03 yields tag VERS with four data bytes and
        /// advances loc by 12. Fewer than eight trailing bytes end the loop quietly, while a length
        /// running past the end makes Array.Copy throw. Blocks are yielded lazily, so that
        /// exception surfaces inside the caller's foreach.
        /// </summary>
        private IEnumerable<TagDataPair> UnpackTLVBlocks(Byte[] tlvData)
        {
            Int32 loc = 0;
            while (loc + 8 <= tlvData.Length)
            {
                String tag = Encoding.UTF8.GetString(tlvData, loc, 4);
                Int32 bigEndian = BitConverter.ToInt32(tlvData, loc + 4);
                Int32 length = IPAddress.NetworkToHostOrder(bigEndian);
                Byte[] data = new Byte[length];
                Array.Copy(tlvData, loc + 8, data, 0, length);
                loc += 8 + length;
                yield return new TagDataPair(tag, data);
            }
        }

        private struct TagDataPair
        {
            public String tag;
            public Byte[] data;

            public TagDataPair(String tag, Byte[] data)
            {
                this.tag = tag;
                this.data = data;
            }
        }

        /// <summary>
        /// One protection class from the keybag. UnwrappedKey stays null until UnlockWithPassKey
        /// fills it.
        /// </summary>
        private class ProtectionClassInfo
        {
            public Int32? ProtectionClass;
            public Byte[] UUID;
            public Int32? Wrap;
            public Byte[] WrappedKey;
            public Int32? KeyType;
            public Byte[] PublicKey;
            public Byte[] UnwrappedKey;
        }
    }
}
