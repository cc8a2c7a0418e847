// Stand-in for the small RFC3394 key-wrap library the program uses (not served here): the AES key
// unwrap of RFC 3394 that backup and note decryption call, written from the RFC.
using System;
using System.Security.Cryptography;

namespace RFC3394
{
    public static class KeyWrapAlgorithm
    {
        static readonly byte[] DefaultIV = { 0xA6, 0xA6, 0xA6, 0xA6, 0xA6, 0xA6, 0xA6, 0xA6 };

        /// <summary>
        /// Unwraps wrappedKey (n+1 blocks of 8 bytes) with the key-encryption key kek; throws a
        /// CryptographicException "Integrity check failed." for a wrong key.
        /// </summary>
        public static byte[] UnwrapKey(byte[] kek, byte[] wrappedKey)
        {
            if (kek == null || wrappedKey == null) throw new ArgumentNullException(kek == null ? nameof(kek) : nameof(wrappedKey));
            if (wrappedKey.Length % 8 != 0 || wrappedKey.Length < 24) throw new ArgumentException("The wrapped key must be a multiple of 8 bytes, at least 24.", nameof(wrappedKey));

            var n = wrappedKey.Length / 8 - 1;
            var a = new byte[8];
            Array.Copy(wrappedKey, a, 8);
            var r = new byte[n * 8];
            Array.Copy(wrappedKey, 8, r, 0, n * 8);

            using (var aes = Aes.Create())
            {
                aes.Mode = CipherMode.ECB;
                aes.Padding = PaddingMode.None;
                aes.Key = kek;
                using (var decryptor = aes.CreateDecryptor())
                {
                    var block = new byte[16];
                    for (var j = 5; j >= 0; j--)
                    {
                        for (var i = n; i >= 1; i--)
                        {
                            var t = (ulong)(n * j + i);
                            Array.Copy(a, block, 8);
                            for (var k = 0; k < 8; k++) block[7 - k] ^= (byte)(t >> (8 * k));
                            Array.Copy(r, (i - 1) * 8, block, 8, 8);
                            var b = decryptor.TransformFinalBlock(block, 0, 16);
                            Array.Copy(b, a, 8);
                            Array.Copy(b, 8, r, (i - 1) * 8, 8);
                        }
                    }
                }
            }

            for (var k = 0; k < 8; k++)
                if (a[k] != DefaultIV[k]) throw new CryptographicException("Integrity check failed.");
            return r;
        }
    }
}
