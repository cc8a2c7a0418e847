using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using iExplorer.Utilities;

namespace iExplorer.Backup_Management.Encryption
{
    /// <summary>
    /// What the newer program asks of the decryptor: unlocking the keybag with a password whose
    /// derived key can be saved and reused, and decrypting backup files to a temp file or into
    /// memory. Keybags of iOS 10.2 and later derive the key in two rounds (DPSL/DPIC, then
    /// SALT/ITER); older ones in one.
    /// </summary>
    public partial class BackupDecryptor
    {
        public enum Status
        {
            Noerr = 0,
            InvalidPassword = 1,
            CouldNotReadKeybag = 2
        }

        /// <summary>
        /// The password and, once it unlocked a keybag, the key derived from it, so a saved
        /// password opens the backup again without the slow derivation.
        /// </summary>
        public class PasswordWithKey
        {
            public byte[] Password { get; set; }
            public byte[] Key { get; set; }
        }

        private byte[] _doubleProtectionSalt;
        private int? _doubleProtectionIterations;

        /// <summary>
        /// Unlocks the keybag with passPair: with its saved Key when it has one, else with a key
        /// derived from its Password (then stored in passPair.Key).
        /// </summary>
        public Status LoadManifestKeybagData(byte[] keybagData, PasswordWithKey passPair)
        {
            if (keybagData == null) return Status.CouldNotReadKeybag;
            if (passPair?.Password == null && passPair?.Key == null) return Status.InvalidPassword;
            Clear();
            _doubleProtectionSalt = null;
            _doubleProtectionIterations = null;

            try
            {
                ParseKeybagData(keybagData);
                foreach (var pair in UnpackTLVBlocks(keybagData))
                {
                    if (pair.tag == "DPSL") _doubleProtectionSalt = pair.data;
                    else if (pair.tag == "DPIC") _doubleProtectionIterations = GetIntFromData(pair.data);
                }
            }
            catch (Exception e)
            {
                TorriVo.LogViewer.LogEvent(TorriVo.LogLevel.ERROR, "Error parsing backup key bag: " + e.Message);
                return Status.CouldNotReadKeybag;
            }

            if (_salt == null || !_iterations.HasValue) return Status.CouldNotReadKeybag;

            var passKey = passPair.Key ?? DerivePassKey(passPair.Password);
            if (!UnlockWithPassKey(passKey)) return Status.InvalidPassword;

            passPair.Key = passKey;
            return Status.Noerr;
        }

        private byte[] DerivePassKey(byte[] password)
        {
            if (_doubleProtectionSalt != null && _doubleProtectionIterations.HasValue)
            {
                using (var round1 = new Rfc2898DeriveBytes(password, _doubleProtectionSalt, _doubleProtectionIterations.Value, HashAlgorithmName.SHA256))
                    password = round1.GetBytes(32);
            }
            return DerivePassKeyFromPassword(password);
        }

        /// <summary>
        /// Decrypts the backup file at localPath with its file key into a new temp file with the
        /// given extension, and returns that file's path.
        /// </summary>
        public string GetDecryptedItem(string localPath, byte[] key, string extension)
        {
            var target = MPUtilities.ReturnTempFilePath(string.IsNullOrEmpty(extension) ? ".tmp" : extension);
            DecryptItem(localPath, key, target);
            return target;
        }

        /// <summary>
        /// Decrypts the backup file at localPath with its file key into memory (no file is written).
        /// </summary>
        public MemoryStream ReadDecryptedItemToMemoryStream(string localPath, byte[] key)
        {
            var classKey = UnwrapClassKey(BitConverter.ToInt32(key, 0), key.Skip(4).ToArray());
            var rtn = new MemoryStream();
            using (var input = File.OpenRead(localPath))
            using (var crypto = new CryptoStream(input, GetAES128Algorithm().CreateDecryptor(classKey, new byte[16]), CryptoStreamMode.Read))
                crypto.CopyTo(rtn);
            rtn.Position = 0;
            return rtn;
        }

        /// <summary>
        /// File attributes stored encrypted with the keybag's class key (first 4 bytes of the
        /// data: the protection class, then the AES-CBC data) and the salt as IV. ManifestDBReader
        /// reads the decrypted Manifest.db, whose file column is plain, and passes no salt, so
        /// backups made by the device don't come here.
        /// </summary>
        public byte[] DecryptFileAttributes(byte[] data, byte[] salt)
        {
            var classKey = _classKeys[BitConverter.ToInt32(data, 0)].UnwrappedKey;
            using (var decryptor = GetAES128Algorithm().CreateDecryptor(classKey, salt.Take(16).ToArray()))
                return decryptor.TransformFinalBlock(data, 4, data.Length - 4);
        }
    }
}
