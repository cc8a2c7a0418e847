/*
 * Checks note decryption and the notes database readers against data built here. LockedRow seals a
 * body the way a locked row holds it and returns that row's column values. NoteCrypto, the
 * attachment factory and NoteDecryptor read those columns back. Given stands in for a passed
 * password check, so each decryption test pairs a row from LockedRow with a decryptor from Given.
 * The reader tests build small SQLite files through SafariExportTests.Database and compare the
 * accounts the readers return.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using iExplorer.Database_Parsing.Backups.Notes;
using iExplorer.Database_Parsing.Backups.Notes.Account;
using iExplorer.Database_Parsing.Backups.Notes.DB_Reader;
using iExplorer.Database_Parsing.Backups.Notes.iOS_9_Note_Attachments;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Parameters;
using Xunit;

namespace iExplorer.Tests
{
    /// <summary>
    /// Notes as the device stores them in NoteStore.sqlite (iOS 9 on) and notes.sqlite (before).
    /// A locked row's password goes through PBKDF2-SHA256 (its salt and iterations) to a key that
    /// unwraps (RFC 3394) the row's own key, which opens its AES-GCM data with the row's IV and tag.
    /// The note class holds a FlowDocument and does not load under Mono, so the decryptor is called
    /// with the crypto of the row a note reads, and the readers at their accounts and folders.
    /// </summary>
    public class NotesTests
    {
        /// <summary>
        /// The one password every LockedRow seals under; any other text, such as "open", is
        /// expected to fail.
        /// </summary>
        const string Password = "sesame";

        /// <summary>
        /// Encrypts plain under a fresh random key and IV with AES-GCM and a 128-bit tag, then
        /// wraps that key under the PBKDF2 key of Password. encrypted receives the ciphertext
        /// without its tag. ivColumn and tagColumn let a media row use the asset column names
        /// instead of the note's.
        /// </summary>
        static Dictionary<string, object> LockedRow(byte[] plain, out byte[] encrypted,
            string ivColumn = "ZCRYPTOINITIALIZATIONVECTOR", string tagColumn = "ZCRYPTOTAG")
        {
            // A fresh 16-byte salt for each row; the 1000 iterations must match the
            // ZCRYPTOITERATIONCOUNT stored below, or the reader derives a different key.
            var salt = SyntheticBackup.Random(16);
            var pbkdf2 = new Pkcs5S2ParametersGenerator(new Sha256Digest());
            pbkdf2.Init(Encoding.UTF8.GetBytes(Password), salt, 1000);
            // 128 bits gives a 16-byte AES key, the key-encryption key Wrap uses on the 16-byte
            // row key.
            var passKey = ((KeyParameter)pbkdf2.GenerateDerivedMacParameters(128)).GetKey();

            var key = SyntheticBackup.Random(16);
            var iv = SyntheticBackup.Random(16);
            var gcm = new GcmBlockCipher(new AesEngine());
            gcm.Init(true, new AeadParameters(new KeyParameter(key), 128, iv));
            // When encrypting, GetOutputSize is the plaintext length plus the 16-byte tag: the
            // 38-byte note body gives 54.
            var sealedData = new byte[gcm.GetOutputSize(plain.Length)];
            // ProcessBytes returns how many bytes it wrote, so DoFinal writes the rest of the
            // ciphertext and the tag straight after them.
            gcm.DoFinal(sealedData, gcm.ProcessBytes(plain, 0, plain.Length, sealedData, 0));
            // GCM appends the tag to the ciphertext. The first plain.Length bytes become the data,
            // and the remainder becomes the tag column.
            encrypted = sealedData.Take(plain.Length).ToArray();

            // The iteration count is stored as a long, the type SQLite gives INTEGER columns, with
            // the same 1000 used for PBKDF2 above.
            return new Dictionary<string, object>
            {
                { "ZISPASSWORDPROTECTED", 1L }, { "ZCRYPTOSALT", salt }, { "ZCRYPTOITERATIONCOUNT", 1000L },
                { "ZCRYPTOWRAPPEDKEY", SyntheticBackup.Wrap(passKey, key) },
                { ivColumn, iv }, { tagColumn, sealedData.Skip(plain.Length).ToArray() }
            };
        }

        /// <summary>
        /// The decryptor as VerifyPassword leaves it once the password passed (that call takes the
        /// note, which does not load here).
        /// </summary>
        static NoteDecryptor Given(string password)
        {
            // A decryptor with no password set, which is how the first assertion of the first test
            // uses it.
            var decryptor = new NoteDecryptor();
            // The password goes in as UTF-8 bytes, the encoding LockedRow feeds to PBKDF2; another
            // encoding of a non-ASCII password would derive another key.
            typeof(NoteDecryptor).GetProperty("Password").SetValue(decryptor, Encoding.UTF8.GetBytes(password));
            return decryptor;
        }

        /// <summary>
        /// Decrypts the same row three ways: without a password, with the right one and with a
        /// wrong one. Only the right password gives the plaintext back; the other two give null.
        /// </summary>
        [Fact]
        public void LockedNoteDataOpensWithItsPasswordOnly()
        {
            var noteData = Encoding.UTF8.GetBytes("the gzipped note body of a locked note");
            // The row's crypto columns become the object DecryptData takes alongside the
            // ciphertext.
            var crypto = NoteCrypto.CreateCrypto(LockedRow(noteData, out var encrypted));

            Assert.Null(new NoteDecryptor().DecryptData(encrypted, crypto));
            Assert.Equal(noteData, Given(Password).DecryptData(encrypted, crypto));
            Assert.Null(Given("open").DecryptData(encrypted, crypto));
        }

        /// <summary>
        /// A link keeps its URL and title in an encrypted JSON column. Before DecryptProperties,
        /// Url is null; afterwards both values come from the JSON.
        /// </summary>
        [Fact]
        public void LockedLinkShowsItsDecryptedUrlAndTitle()
        {
            var json = Encoding.UTF8.GetBytes("{\"urlString\":\"https://example.org/page\",\"title\":\"Example\"}");
            var row = LockedRow(json, out var encrypted);
            // The crypto columns of LockedRow sit beside the attachment's own columns.
            // "public.url" makes CreateAttachment return the UrlNoteAttachment the cast below
            // expects.
            row["Z_PK"] = 5L; row["ZIDENTIFIER"] = "A1"; row["ZTYPEUTI"] = "public.url"; row["ZENCRYPTEDVALUESJSON"] = encrypted;

            var link = (UrlNoteAttachment)IOS9NoteAttachment.CreateAttachment(row);
            Assert.Null(link.Url);
            link.DecryptProperties(Given(Password));
            Assert.Equal("https://example.org/page", link.Url);
            Assert.Equal("Example", link.Title);
        }

        [Fact]
        public void LockedImageFileDecryptsWithItsMediaKey()
        {
            var picture = Enumerable.Range(0, 1000).Select(i => (byte)(i * 7)).ToArray();
            // The media row carries its IV and tag under the asset column names, which is why
            // DecryptFile is called with CryptoKind.Asset.
            var media = LockedRow(picture, out var encrypted, "ZASSETCRYPTOINITIALIZATIONVECTOR", "ZASSETCRYPTOTAG");
            media["ZIDENTIFIER"] = "M1";
            // The attachment points at its media row through ZMEDIA. That row is attached by hand
            // as MediaDbRow, after which the attachment reports Media as its source.
            var image = IOS9NoteAttachment.CreateAttachment(new Dictionary<string, object>
                { { "Z_PK", 4L }, { "ZIDENTIFIER", "A2" }, { "ZTYPEUTI", "public.jpeg" }, { "ZMEDIA", 6L } });
            image.MediaDbRow = media;
            Assert.Equal(IOS9NoteAttachment.SourceType.Media, image.Source);

            // A unique temp folder, with the encrypted file named after the media row's
            // ZIDENTIFIER.
            var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ie-notes-" + Guid.NewGuid().ToString("N"))).FullName;
            File.WriteAllBytes(Path.Combine(dir, "M1"), encrypted);
            var output = Path.Combine(dir, "out");

            Assert.True(Given(Password).DecryptFile(Path.Combine(dir, "M1"), output, image.MediaCrypto, NoteDecryptor.CryptoKind.Asset));
            Assert.Equal(picture, File.ReadAllBytes(output));
            // A wrong password makes DecryptFile return false.
            Assert.False(Given("open").DecryptFile(Path.Combine(dir, "M1"), output, image.MediaCrypto, NoteDecryptor.CryptoKind.Asset));
        }

        /// <summary>
        /// One table holds the newer store's accounts, folders and notes; created empty, it gives
        /// the reader nothing to list.
        /// </summary>
        const string NoteStoreTable = "CREATE TABLE ZICCLOUDSYNCINGOBJECT (Z_PK INTEGER PRIMARY KEY, ZACCOUNTTYPE INTEGER, ZNAME TEXT, " +
                                      "ZACCOUNTNAMEFORACCOUNTLISTSORTING TEXT, ZFOLDERTYPE INTEGER, ZTITLE2 TEXT, ZACCOUNT4 INTEGER, ZFOLDER INTEGER);";

        /// <summary>
        /// Each account names its store in ZDEFAULTSTORE, each store points back at its account,
        /// and notes point at a store.
        /// </summary>
        const string IOS4Tables = "CREATE TABLE ZACCOUNT (Z_PK INTEGER PRIMARY KEY, ZNAME TEXT, ZTYPE INTEGER, ZDEFAULTSTORE INTEGER);" +
                                  "CREATE TABLE ZSTORE (Z_PK INTEGER PRIMARY KEY, ZACCOUNT INTEGER);" +
                                  "CREATE TABLE ZNOTE (Z_PK INTEGER PRIMARY KEY, ZSTORE INTEGER);";

        // A folder's notes list (List<Note>) does not load under Mono: the databases here hold
        // accounts and no notes, so the readers make no folders.
        [Fact]
        public void OlderNotesDatabaseListsOnlyItsOwnRemoteAccountsBesideNewerNotes()
        {
            // Three accounts, each with its own store; ZTYPE 0 marks the local one, which is
            // checked below as NoteAccount.Type.Local.
            var path = SafariExportTests.Database("notes.sqlite", IOS4Tables +
                "INSERT INTO ZACCOUNT VALUES (1, 'iCloud', 1, 11), (2, 'Gmail', 1, 12), (3, 'On My iPhone', 0, 13);" +
                "INSERT INTO ZSTORE VALUES (11, 1), (12, 2), (13, 3);");

            // The list passed in holds accounts already read from the newer store; it is empty
            // here, so all three are listed.
            var all = new IOS4DbReader(null, path, new List<NoteAccount>()).LoadAllAccountsAndFolders().ToList();
            Assert.Equal(new[] { "iCloud", "Gmail", "On My iPhone" }, all.Select(a => a.DisplayName));
            Assert.Equal(NoteAccount.Type.Local, all[2].AccountType);
            Assert.Empty(all.SelectMany(a => a.Children));

            // An account the newer store already lists is not listed twice.
            var newer = new List<NoteAccount> { new IOS9NoteAccount(new Dictionary<string, object> { { "ZNAME", "iCloud" } }) };
            // iCloud is left out because the newer store already names it, and On My iPhone
            // because it is local, which leaves Gmail.
            var remote = new IOS4DbReader(null, path, newer).LoadOnlyRemoteAccountsAndFolders();
            Assert.Equal(new[] { "Gmail" }, remote.Select(a => a.DisplayName));
        }

        [Fact]
        public void EmptyNotesDatabasesGiveNoNotes()
        {
            var store = SafariExportTests.Database("NoteStore.sqlite", NoteStoreTable);
            Assert.Empty(new IOS9DbReader(null, store, new NoteDecryptor()).LoadAccountsAndFolders());

            var older = SafariExportTests.Database("notes.sqlite", IOS4Tables);
            Assert.Empty(new IOS4DbReader(null, older, new List<NoteAccount>()).LoadAllAccountsAndFolders());
        }
    }
}
