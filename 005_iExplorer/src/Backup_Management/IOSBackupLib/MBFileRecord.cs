/*
 * Reads an iOS 5–9 backup's Manifest.mbdb catalog into records and gives each record the hashed
 * name its file has in the backup folder. ReadAll walks the bytes with one cursor, pos, and passes
 * it by ref to ReadData and ReadString. Each of those reads a big-endian 16-bit length and then
 * that many bytes, and moves pos past both.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using iExplorer.mbdbdump;

namespace iExplorer.Backup_Management.IOSBackupLib
{
    /// <summary>
    /// One file record of a Manifest.mbdb catalog (backups of iOS 5 to 9). Its file is stored in
    /// the backup folder under key = SHA-1 of "domain-path".
    /// </summary>
    public class MBFileRecord
    {
        public string Domain { get; set; }
        public string RelativePath { get; set; }
        public string LinkTarget { get; set; }
        public byte[] DataHash { get; set; }
        /// <summary>
        /// The file's key: its protection class (4 bytes) then the wrapped key; null when not
        /// encrypted.
        /// </summary>
        public byte[] EncryptionKey { get; set; }
        public ushort Mode { get; set; }
        public long FileLength { get; set; }
        public DateTime ModifiedDate { get; set; }
        public Dictionary<string, string> Properties { get; } = new Dictionary<string, string>();

        /// <summary>
        /// Masking with 0xE000 keeps the file-type bits. For example, the 0x41ED that MBDBReader
        /// gives its made-up domain folders yields 0x4000, so it is a directory; 0x81A4 yields
        /// 0x8000, so it is not.
        /// </summary>
        public bool IsDirectory => (Mode & 0xE000) == 0x4000;

        public string key
        {
            get
            {
                // The hash is computed again on every read and written as 40 lowercase hex
                // characters. A null Domain or RelativePath counts as empty text.
                using (var sha1 = SHA1.Create())
                    return string.Concat(sha1.ComputeHash(Encoding.UTF8.GetBytes(Domain + "-" + RelativePath)).Select(b => b.ToString("x2")));
            }
        }

        /// <summary>
        /// Reads every record of a Manifest.mbdb file (header "mbdb" 5 0, then big-endian records).
        /// </summary>
        public static List<MBFileRecord> ReadAll(string mbdbPath)
        {
            var data = File.ReadAllBytes(mbdbPath);
            if (data.Length < 6 || Encoding.ASCII.GetString(data, 0, 4) != "mbdb")
                throw new InvalidDataException("Not a Manifest.mbdb file: " + mbdbPath);

            var records = new List<MBFileRecord>();
            // Skips the four magic bytes and the two bytes after them.
            var pos = 6;
            while (pos < data.Length)
            {
                var r = new MBFileRecord
                {
                    Domain = ReadString(data, ref pos),
                    RelativePath = ReadString(data, ref pos) ?? "",
                    LinkTarget = ReadString(data, ref pos),
                    DataHash = ReadData(data, ref pos),
                    EncryptionKey = ReadData(data, ref pos)
                };
                r.Mode = BigEndianBitConverter.ToUInt16(data, pos); pos += 2;
                // Skips the fixed-size fields the record keeps no value for.
                pos += 8 + 4 + 4; // inode, user and group
                // Reads an unsigned 32-bit count of Unix seconds and converts it to a UTC time.
                r.ModifiedDate = DateTimeOffset.FromUnixTimeSeconds(BigEndianBitConverter.ToUInt32(data, pos)).UtcDateTime; pos += 4;
                pos += 4 + 4; // access and change times
                r.FileLength = BigEndianBitConverter.ToInt64(data, pos); pos += 8;
                pos += 1; // protection class
                // The count is a single byte, so a record holds at most 255 properties.
                int propertyCount = data[pos++];
                for (var i = 0; i < propertyCount; i++)
                {
                    var name = ReadString(data, ref pos);
                    // A null name is stored under "", and a repeated name keeps its last value.
                    r.Properties[name ?? ""] = ReadString(data, ref pos);
                }
                records.Add(r);
            }
            return records;
        }

        static byte[] ReadData(byte[] data, ref int pos)
        {
            var length = BigEndianBitConverter.ToUInt16(data, pos);
            pos += 2;
            // 0xFFFF marks an absent value, which gives null; a length of 0 gives an empty array.
            // For example, the bytes 00 03 'a' 'b' 'c' give length 3, and pos moves ahead 5.
            if (length == 0xFFFF) return null;
            var rtn = new byte[length];
            Array.Copy(data, pos, rtn, 0, length);
            pos += length;
            return rtn;
        }

        static string ReadString(byte[] data, ref int pos)
        {
            var bytes = ReadData(data, ref pos);
            return bytes == null ? null : Encoding.UTF8.GetString(bytes);
        }
    }
}
