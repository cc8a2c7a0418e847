/*
 * Produces backup files in the encodings a device uses: a temporary backup folder, binary plists,
 * a keybag and encrypted file content. The static BinaryPlist also builds plists and keyed
 * archives for the Safari and voicemail tests. The encryption helpers form a chain. Keybag wraps
 * ClassKey under a key derived from the password, and WriteEncryptedFile wraps each file's key
 * under ClassKey. A file therefore opens with the keybag and password of the same instance. Wrap
 * and Random are shared with NotesTests.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Parameters;

namespace iExplorer.Tests
{
    /// <summary>
    /// Builds a device backup in a temporary folder the way the device writes one: plists,
    /// keybag, encrypted files.
    /// </summary>
    internal class SyntheticBackup
    {
        /// <summary>
        /// A unique temp folder ending in a 40-character hex folder name, the shape of a backup
        /// folder.
        /// </summary>
        public string Location { get; }

        public SyntheticBackup()
        {
            Location = Path.Combine(Path.GetTempPath(), "ie-tests-" + Guid.NewGuid().ToString("N"), "0123456789abcdef0123456789abcdef01234567");
            Directory.CreateDirectory(Location);
        }

        /// <summary>
        /// File.WriteAllBytes needs the folder to exist, so name sits directly in Location or in a
        /// folder already made.
        /// </summary>
        public void WritePlist(string name, Dictionary<string, object> dict) => File.WriteAllBytes(Path.Combine(Location, name), BinaryPlist(dict));

        /// <summary>
        /// A keyed archive's reference to an entry of its $objects.
        /// </summary>
        public struct Uid
        {
            public Uid(int index) => Index = index;
            public int Index { get; }
        }

        /// <summary>
        /// A binary plist (bplist00) of dicts, arrays, strings, booleans, integers, reals (float: 4
        /// bytes, double: 8), data and UIDs, the way the device writes them.
        /// </summary>
        public static byte[] BinaryPlist(object root)
        {
            // Encoded objects in object-table order; a reference to an object is its index in this
            // list.
            var objects = new List<byte[]>();
            int Add(object value)
            {
                var index = objects.Count;
                // The slot is reserved before any children are added, so a container gets a lower
                // index than its contents and the root becomes object 0.
                objects.Add(null);
                switch (value)
                {
                    case Dictionary<string, object> dict:
                        // All key references come before all value references, as the bplist dict
                        // layout requires. Each reference is written as one byte, matching the
                        // reference size 1 in the trailer, so the table can address at most 256
                        // objects.
                        var refs = dict.Keys.Select(k => Add(k)).Concat(dict.Values.Select(v => Add(v))).ToList();
                        // The dict header is 0xD0 combined with the count; a two-entry dict, for
                        // example, starts with 0xD2.
                        objects[index] = Marker(0xD0, dict.Count).Concat(refs.Select(r => (byte)r)).ToArray();
                        break;
                    case List<object> list:
                        var items = list.Select(v => Add(v)).ToList();
                        objects[index] = Marker(0xA0, list.Count).Concat(items.Select(r => (byte)r)).ToArray();
                        break;
                    case bool b: objects[index] = new[] { (byte)(b ? 0x09 : 0x08) }; break;
                    // HostToNetworkOrder makes the value big-endian; 0x12 marks a 4-byte integer
                    // and 0x13 an 8-byte one.
                    case int i: objects[index] = new byte[] { 0x12 }.Concat(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(i))).ToArray(); break;
                    case long l: objects[index] = new byte[] { 0x13 }.Concat(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(l))).ToArray(); break;
                    // Reversing BitConverter's little-endian bytes gives big-endian on a
                    // little-endian host; 0x22 marks a 4-byte real and 0x23 an 8-byte one.
                    case float f: objects[index] = new byte[] { 0x22 }.Concat(Enumerable.Reverse(BitConverter.GetBytes(f))).ToArray(); break;
                    case double d: objects[index] = new byte[] { 0x23 }.Concat(Enumerable.Reverse(BitConverter.GetBytes(d))).ToArray(); break;
                    case byte[] data: objects[index] = Marker(0x40, data.Length).Concat(data).ToArray(); break;
                    // 0x80 marks a one-byte UID that holds an index into a keyed archive's
                    // $objects.
                    case Uid u: objects[index] = new byte[] { 0x80, (byte)u.Index }; break;
                    // Any other value is cast to string and written as ASCII with marker 0x50; a
                    // value of any other type throws on the cast.
                    default: var s = (string)value; objects[index] = Marker(0x50, s.Length).Concat(Encoding.ASCII.GetBytes(s)).ToArray(); break;
                }
                return index;
            }
            Add(root);

            var output = new List<byte>(Encoding.ASCII.GetBytes("bplist00"));
            var offsets = new List<int>();
            // Offsets count from the start of the file, header included, so the first object sits
            // at 8.
            foreach (var o in objects) { offsets.Add(output.Count); output.AddRange(o); }
            var tableOffset = output.Count;
            // Each offset is written as 4 big-endian bytes, matching the offset size in the
            // trailer.
            foreach (var off in offsets) output.AddRange(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(off)));
            // The 32-byte trailer has six unused bytes, the offset size 4 and the reference size
            // 1. Then come the object count, the top object (0, the root) and the offset table's
            // position, each as 8 big-endian bytes.
            output.AddRange(new byte[6]);
            output.Add(4); // offset size
            output.Add(1); // object reference size
            output.AddRange(BitConverter.GetBytes(IPAddress.HostToNetworkOrder((long)objects.Count)));
            output.AddRange(BitConverter.GetBytes(0L));
            output.AddRange(BitConverter.GetBytes(IPAddress.HostToNetworkOrder((long)tableOffset)));
            return output.ToArray();
        }

        /// <summary>
        /// Counts below 15 fit in the marker's low nibble. Larger counts set that nibble to 0xF and
        /// follow it with a two-byte big-endian integer (0x11); 1000 bytes of data, for example,
        /// start 0x4F 0x11 0x03 0xE8.
        /// </summary>
        static byte[] Marker(int type, int count)
            => count < 15 ? new[] { (byte)(type | count) } : new[] { (byte)(type | 0xF), (byte)0x11, (byte)(count >> 8), (byte)count };

        #region Encryption

        /// <summary>
        /// Written into the keybag's CLAS entry and in front of each wrapped file key.
        /// </summary>
        public const int ProtectionClass = 3;
        /// <summary>
        /// A random 32-byte key per instance; every file key is wrapped under it.
        /// </summary>
        public byte[] ClassKey { get; } = Random(32);

        /// <summary>
        /// A backup keybag (iOS 10.2 style: the password goes through PBKDF2-SHA256 with DPSL/DPIC,
        /// then PBKDF2-SHA1 with SALT/ITER) that holds ClassKey wrapped with the password's key.
        /// </summary>
        public byte[] Keybag(string password)
        {
            var salt = Random(20);
            var dpsl = Random(20);
            byte[] round1;
            // First round: PBKDF2-SHA256 over the password with DPSL and 5 iterations, matching
            // the DPIC entry written below.
            using (var d = new Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(password), dpsl, 5, HashAlgorithmName.SHA256)) round1 = d.GetBytes(32);
            byte[] passKey;
            // Second round: PBKDF2 with Rfc2898DeriveBytes' default SHA-1 over the first round's
            // 32 bytes, using SALT and 3 iterations to match ITER.
            using (var d = new Rfc2898DeriveBytes(round1, salt, 3)) passKey = d.GetBytes(32);

            var tlv = new List<byte>();
            // Each entry is four ASCII tag bytes, a 4-byte big-endian length, then the data.
            void Add(string tag, byte[] data)
            {
                tlv.AddRange(Encoding.ASCII.GetBytes(tag));
                tlv.AddRange(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(data.Length)));
                tlv.AddRange(data);
            }
            byte[] Int(int v) => BitConverter.GetBytes(IPAddress.HostToNetworkOrder(v));
            Add("VERS", Int(4)); Add("TYPE", Int(1)); Add("UUID", Random(16)); Add("WRAP", Int(1));
            Add("SALT", salt); Add("ITER", Int(3)); Add("DPWT", Int(1)); Add("DPIC", Int(5)); Add("DPSL", dpsl);
            // The class entry starts at its own UUID; CLAS names the class, and WPKY holds
            // ClassKey wrapped under the derived password key.
            Add("UUID", Random(16)); Add("CLAS", Int(ProtectionClass)); Add("WRAP", Int(3)); Add("KTYP", Int(0)); Add("WPKY", Wrap(passKey, ClassKey));
            return tlv.ToArray();
        }

        /// <summary>
        /// Writes an encrypted file into the backup (AES-256-CBC, zero IV, under its own file key)
        /// and returns that key as the backup stores it: protection class, then the key wrapped
        /// with ClassKey.
        /// </summary>
        public byte[] WriteEncryptedFile(string relativePath, byte[] content)
        {
            // A fresh 32-byte key per file, so the cipher is AES-256.
            var fileKey = Random(32);
            using (var aes = Aes.Create())
            {
                aes.Key = fileKey;
                // The IV is zero, and Aes defaults to CBC with PKCS7 padding, so the file is the
                // content rounded up to the next 16 bytes; 16 bytes of content become 32.
                aes.IV = new byte[16];
                using (var enc = aes.CreateEncryptor())
                {
                    var path = Path.Combine(Location, relativePath);
                    Directory.CreateDirectory(Path.GetDirectoryName(path));
                    File.WriteAllBytes(path, enc.TransformFinalBlock(content, 0, content.Length));
                }
            }
            // BitConverter writes the class in host byte order (03 00 00 00 on a little-endian
            // host), followed by the 40-byte wrap of the 32-byte key.
            return BitConverter.GetBytes(ProtectionClass).Concat(Wrap(ClassKey, fileKey)).ToArray();
        }

        /// <summary>
        /// RFC 3394 AES key wrap. The output is 8 bytes longer than key, and key must be a multiple
        /// of 8 bytes. The kek length sets the AES size: 16 bytes in NotesTests, 32 bytes here.
        /// </summary>
        internal static byte[] Wrap(byte[] kek, byte[] key)
        {
            var engine = new Rfc3394WrapEngine(new AesEngine());
            engine.Init(true, new KeyParameter(kek));
            return engine.Wrap(key, 0, key.Length);
        }

        /// <summary>
        /// Cryptographically random bytes, used for keys, salts, IVs and test content.
        /// </summary>
        internal static byte[] Random(int length)
        {
            var bytes = new byte[length];
            using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(bytes);
            return bytes;
        }

        #endregion
    }
}
