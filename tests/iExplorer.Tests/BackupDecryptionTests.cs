using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using iExplorer.Backup_Management;
using iExplorer.Backup_Management.Encryption;
using Xunit;

namespace iExplorer.Tests
{
    public class BackupDecryptionTests
    {
        static (SyntheticBackup backup, byte[] fileKey, byte[] content) EncryptedBackup(string password)
        {
            var backup = new SyntheticBackup();
            backup.WritePlist("Manifest.plist", new Dictionary<string, object>
            {
                { "IsEncrypted", true },
                { "BackupKeyBag", backup.Keybag(password) },
                { "Version", "10.0" }
            });
            var content = Encoding.UTF8.GetBytes("BEGIN:VCARD\nFN:Anna\nEND:VCARD\n");
            var fileKey = backup.WriteEncryptedFile("ab/ab12", content);
            return (backup, fileKey, content);
        }

        [Fact]
        public void EncryptedBackupDecryptsWithItsPassword()
        {
            var (backup, fileKey, content) = EncryptedBackup("sesame");
            var metadata = new BackupMetadata(backup.Location);
            Assert.True(metadata.IsEncrypted);

            var decryptor = new BackupDecryptor();
            var pass = new BackupDecryptor.PasswordWithKey { Password = Encoding.UTF8.GetBytes("sesame") };
            Assert.Equal(BackupDecryptor.Status.Noerr, decryptor.LoadManifestKeybagData(metadata.BackupKeybag, pass));

            var decrypted = decryptor.GetDecryptedItem(Path.Combine(backup.Location, "ab/ab12"), fileKey, ".vcf");
            Assert.Equal(content, File.ReadAllBytes(decrypted));
            Assert.Equal(content, decryptor.ReadDecryptedItemToMemoryStream(Path.Combine(backup.Location, "ab/ab12"), fileKey).ToArray());
        }

        [Fact]
        public void FileKeyThatDoesNotUnwrapWritesNoFile()
        {
            var (backup, fileKey, _) = EncryptedBackup("sesame");
            var decryptor = new BackupDecryptor();
            decryptor.LoadManifestKeybagData(new BackupMetadata(backup.Location).BackupKeybag, new BackupDecryptor.PasswordWithKey { Password = Encoding.UTF8.GetBytes("sesame") });
            var target = Path.Combine(backup.Location, "out.vcf");

            Assert.ThrowsAny<System.Exception>(() => decryptor.DecryptItem(Path.Combine(backup.Location, "ab/ab12"), fileKey.Take(fileKey.Length - 8).ToArray(), target));
            Assert.False(File.Exists(target));
        }

        [Fact]
        public void WrongPasswordIsRefusedAndASavedKeyReopens()
        {
            var (backup, _, _) = EncryptedBackup("sesame");
            var keybag = new BackupMetadata(backup.Location).BackupKeybag;

            var wrong = new BackupDecryptor.PasswordWithKey { Password = Encoding.UTF8.GetBytes("open") };
            Assert.Equal(BackupDecryptor.Status.InvalidPassword, new BackupDecryptor().LoadManifestKeybagData(keybag, wrong));
            Assert.Null(wrong.Key);

            var right = new BackupDecryptor.PasswordWithKey { Password = Encoding.UTF8.GetBytes("sesame") };
            new BackupDecryptor().LoadManifestKeybagData(keybag, right);
            var saved = new BackupDecryptor.PasswordWithKey { Key = right.Key };
            Assert.Equal(BackupDecryptor.Status.Noerr, new BackupDecryptor().LoadManifestKeybagData(keybag, saved));
        }
    }
}
