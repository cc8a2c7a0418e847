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
        public string Location { get; }

        public SyntheticBackup()
        {
            Location = Path.Combine(Path.GetTempPath(), "ie-tests-" + Guid.NewGuid().ToString("N"), "0123456789abcdef0123456789abcdef01234567");
            Directory.CreateDirectory(Location);
        }

        public void WritePlist(string name, Dictionary<string, object> dict) => File.WriteAllBytes(Path.Combine(Location, name), BinaryPlist(dict));

        /// <summary>
        /// A binary plist (bplist00) of one dict whose values are strings, booleans, integers or data.
        /// </summary>
        public static byte[] BinaryPlist(Dictionary<string, object> dict)
        {
            var objects = new List<byte[]> { null };
            foreach (var key in dict.Keys) objects.Add(Marker(0x50, key.Length).Concat(Encoding.ASCII.GetBytes(key)).ToArray());
            foreach (var value in dict.Values)
            {
                switch (value)
                {
                    case bool b: objects.Add(new[] { (byte)(b ? 0x09 : 0x08) }); break;
                    case long l: objects.Add(new byte[] { 0x13 }.Concat(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(l))).ToArray()); break;
                    case byte[] d: objects.Add(Marker(0x40, d.Length).Concat(d).ToArray()); break;
                    default: var s = (string)value; objects.Add(Marker(0x50, s.Length).Concat(Encoding.ASCII.GetBytes(s)).ToArray()); break;
                }
            }
            objects[0] = Marker(0xD0, dict.Count).Concat(Enumerable.Range(1, dict.Count * 2).Select(i => (byte)i)).ToArray();

            var output = new List<byte>(Encoding.ASCII.GetBytes("bplist00"));
            var offsets = new List<int>();
            foreach (var o in objects) { offsets.Add(output.Count); output.AddRange(o); }
            var tableOffset = output.Count;
            foreach (var off in offsets) output.AddRange(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(off)));
            output.AddRange(new byte[6]);
            output.Add(4); // offset size
            output.Add(1); // object reference size
            output.AddRange(BitConverter.GetBytes(IPAddress.HostToNetworkOrder((long)objects.Count)));
            output.AddRange(BitConverter.GetBytes(0L));
            output.AddRange(BitConverter.GetBytes(IPAddress.HostToNetworkOrder((long)tableOffset)));
            return output.ToArray();
        }

        static byte[] Marker(int type, int count)
            => count < 15 ? new[] { (byte)(type | count) } : new[] { (byte)(type | 0xF), (byte)0x11, (byte)(count >> 8), (byte)count };

        #region Encryption

        public const int ProtectionClass = 3;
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
            using (var d = new Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(password), dpsl, 5, HashAlgorithmName.SHA256)) round1 = d.GetBytes(32);
            byte[] passKey;
            using (var d = new Rfc2898DeriveBytes(round1, salt, 3)) passKey = d.GetBytes(32);

            var tlv = new List<byte>();
            void Add(string tag, byte[] data)
            {
                tlv.AddRange(Encoding.ASCII.GetBytes(tag));
                tlv.AddRange(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(data.Length)));
                tlv.AddRange(data);
            }
            byte[] Int(int v) => BitConverter.GetBytes(IPAddress.HostToNetworkOrder(v));
            Add("VERS", Int(4)); Add("TYPE", Int(1)); Add("UUID", Random(16)); Add("WRAP", Int(1));
            Add("SALT", salt); Add("ITER", Int(3)); Add("DPWT", Int(1)); Add("DPIC", Int(5)); Add("DPSL", dpsl);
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
            var fileKey = Random(32);
            using (var aes = Aes.Create())
            {
                aes.Key = fileKey;
                aes.IV = new byte[16];
                using (var enc = aes.CreateEncryptor())
                {
                    var path = Path.Combine(Location, relativePath);
                    Directory.CreateDirectory(Path.GetDirectoryName(path));
                    File.WriteAllBytes(path, enc.TransformFinalBlock(content, 0, content.Length));
                }
            }
            return BitConverter.GetBytes(ProtectionClass).Concat(Wrap(ClassKey, fileKey)).ToArray();
        }

        static byte[] Wrap(byte[] kek, byte[] key)
        {
            var engine = new Rfc3394WrapEngine(new AesEngine());
            engine.Init(true, new KeyParameter(kek));
            return engine.Wrap(key, 0, key.Length);
        }

        static byte[] Random(int length)
        {
            var bytes = new byte[length];
            using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(bytes);
            return bytes;
        }

        #endregion
    }
}
