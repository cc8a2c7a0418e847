/*
 * Decrypts password-protected iOS 9 note data. VerifyPassword stores a password only after the key
 * derived from it unwraps a note's wrapped key. DecryptData and DecryptFile then use that stored
 * password for each NoteCrypto record: they derive a key with PBKDF2-SHA256 from the record's salt
 * and iteration count, unwrap the record's key with RFC 3394, and run AES-GCM with the record's IV
 * and tag. Before a password is verified, both decrypt methods return null or false. A wrong key
 * or a failed tag also returns null or false instead of throwing. Change notifications let bound
 * UI react once a key is available.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Security.Cryptography;
using iExplorer.Database_Parsing.Backups.Notes.iOS_9_Note_Attachments;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Parameters;
using RFC3394;

namespace iExplorer.Database_Parsing.Backups.Notes {
    public class NoteDecryptor : INotifyPropertyChanged {
        public enum CryptoKind {
            Regular,
            Asset,
            Fallback,
        }
        
        private byte[] _password;
        public byte[] Password {
            get => _password;
            private set {
                // Equals on arrays compares references, so setting a new array with the same bytes
                // still counts as a change and raises both notifications.
                if (Equals(_password, value)) {
                    return;
                }
                _password = value;
                OnPropertyChanged(nameof(HasValidKey));
                OnPropertyChanged(nameof(Password));
            }
        }

        public bool HasValidKey => Password != null;

        /// <summary>
        /// A wrong password fails the unwrap integrity check and returns false, leaving any
        /// previously stored password in place.
        /// </summary>
        public bool VerifyPassword(byte[] password, Notes.IOS9Note note) {
            byte[] passKey = DerivePassKey(password, note.Crypto.Salt, note.Crypto.IterationCount);
            var unwrappedKey = UnwrapKey(passKey, note.Crypto.WrappedKey);
            if (unwrappedKey == null) {
                return false;
            }

            Password = password;
            return true;
        }
        
        
        public byte[] DecryptData(byte[] encrypted, NoteCrypto crypto) {
            if (!HasValidKey) {
                return null;
            }
            
            // The key is derived again on every call with this record's salt and iteration count,
            // so each decryption pays the full PBKDF2 cost.
            byte[] passKey = DerivePassKey(Password, crypto.Salt, crypto.IterationCount);
            var key = UnwrapKey(passKey, crypto.WrappedKey);
            if (key == null) {
                return null;
            }

            return DecryptData(encrypted, key, crypto.InitializationVector, crypto.AuthTag);
        }

        public bool DecryptFile(string inputPath, string outputPath, NoteCrypto crypto, CryptoKind kind = CryptoKind.Regular) {
            if (!HasValidKey) {
                return false;
            }
            
            byte[] passKey = DerivePassKey(Password, crypto.Salt, crypto.IterationCount);
            var key = UnwrapKey(passKey, crypto.WrappedKey);
            if (key == null) {
                return false;
            }
            
            // The same unwrapped key serves all three kinds; only the IV and tag pair taken from
            // the crypto record differs.
            switch (kind) {
                case CryptoKind.Regular:
                    return DecryptFile(inputPath, outputPath, key, crypto.InitializationVector, crypto.AuthTag);
                case CryptoKind.Asset:
                    return DecryptFile(inputPath, outputPath, key, crypto.AssetInitializationVector, crypto.AssetAuthTag);
                case CryptoKind.Fallback:
                    return DecryptFile(inputPath, outputPath, key, crypto.FallbackInitializationVector, crypto.FallbackAuthTag);
                default:
                    return false;
            }
        }
        
        
        private byte[] DerivePassKey(byte[] password, byte[] salt, int iterations) {
            var pbkdf2 = new Pkcs5S2ParametersGenerator(new Sha256Digest());
            pbkdf2.Init(password, salt, iterations);
            // The length is in bits: 128 gives a 16-byte key-encryption key for the unwrap.
            return ((KeyParameter) pbkdf2.GenerateDerivedMacParameters(128)).GetKey();
        }
        
        private byte[] UnwrapKey(byte[] passKey, byte[] wrappedKey) {
            try {
                return RFC3394.KeyWrapAlgorithm.UnwrapKey(passKey, wrappedKey);
            } catch (CryptographicException e) {
                // Only an integrity failure, which is how a wrong password shows up, maps to null;
                // it is recognised by its message text. Any other cryptographic error propagates.
                if (e.Message == "Integrity check failed.") {
                    return null;
                }
                else {
                    throw;
                }
            }
        }
        
        private byte[] DecryptData(byte[] encrypted, byte[] key, byte[] initVector, byte[] authTag) {
            var cipher = new GcmBlockCipher(new AesFastEngine());
            // 128 is the GCM tag length in bits, so the tag passed in is expected to be 16 bytes.
            var parameters = new AeadParameters(new KeyParameter(key), 128, initVector);
            cipher.Init(forEncryption: false, parameters);

            // Sized to the ciphertext alone because the tag bytes produce no plaintext. Example:
            // 100 ciphertext bytes plus a 16-byte tag yield 100 output bytes.
            var decryptedData = new byte[encrypted.Length];
            int outputLength = cipher.ProcessBytes(encrypted, 0, encrypted.Length, decryptedData, 0);
            // The tag is stored apart from the ciphertext, so it is fed in last, where the GCM
            // decryptor expects it; DoFinal then checks it.
            outputLength += cipher.ProcessBytes(authTag, 0, authTag.Length, decryptedData, outputLength);

            try {
                // A tag mismatch throws here and is turned into null, so plaintext is returned
                // only after authentication succeeds.
                outputLength += cipher.DoFinal(decryptedData, outputLength);
            } catch (InvalidCipherTextException) {
                return null;
            }
            
            return decryptedData;
        }
        
        /// <summary>
        /// Streams the file through AES-GCM in 512-byte reads. Plaintext is written as the cipher
        /// releases it, so when authentication fails and this returns false, outputPath has already
        /// been created and holds the unauthenticated output.
        /// </summary>
        private bool DecryptFile(string inputPath, string outputPath, byte[] key, byte[] initVector, byte[] authTag) {
            var cipher = new GcmBlockCipher(new AesFastEngine());
            var parameters = new AeadParameters(new KeyParameter(key), 128, initVector);
            cipher.Init(forEncryption: false, parameters);

            using (var inputStream = new FileStream(inputPath, FileMode.Open, FileAccess.Read)) {
                using (var reader = new BinaryReader(inputStream)) {
                    using (var outputStream = new FileStream(outputPath, FileMode.Create, FileAccess.Write)) {
                        using (var writer = new BinaryWriter(outputStream)) {
                            const int defaultBufferSize = 512;
                            
                            byte[] buffer;
                            var bytesRead = reader.ReadBytes(defaultBufferSize);
                            while (bytesRead.Length != 0) {
                                // GetOutputSize accounts for bytes the cipher is still holding, so
                                // the buffer is large enough for whatever this ProcessBytes call
                                // releases.
                                buffer = new byte[cipher.GetOutputSize(bytesRead.Length)];
                                var written = cipher.ProcessBytes(bytesRead, 0, bytesRead.Length, buffer, 0);
                                writer.Write(buffer, 0, written); // the cipher keeps back the last tag-length bytes of what it was given

                                bytesRead = reader.ReadBytes(defaultBufferSize);
                            }

                            // We must also write the the auth tag for GCM based block ciphers (AES used in iOS 9 encryption is an example)
                            buffer = new byte[cipher.GetOutputSize(authTag.Length)];
                            var tagWritten = cipher.ProcessBytes(authTag, 0, authTag.Length, buffer, 0);
                            writer.Write(buffer, 0, tagWritten);
                            
                            try {
                                buffer = new byte[cipher.GetOutputSize(0)];
                                // Flushes the remaining held-back plaintext and verifies the tag;
                                // an InvalidCipherTextException here means the key, IV or data did
                                // not match.
                                var finalWritten = cipher.DoFinal(buffer, 0);
                                writer.Write(buffer, 0, finalWritten);
                            } catch (InvalidCipherTextException) {
                                return false;
                            }
                        }
                    }
                }
            }
            
            return true;
        }

        #region INotifyPropertyChanged Members
        [field:NonSerialized] public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Handlers run synchronously on the thread that changed the property.
        /// </summary>
        public virtual void OnPropertyChanged(string propertyName) {
            var handler = PropertyChanged;
            if (handler != null) {
                var e = new PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }
        #endregion
    }
}
