using System.Collections.Generic;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes.iOS_9_Note_Attachments
{
    /// <summary>
    /// The encryption fields of a locked note or attachment row of NoteStore.sqlite (the row as a
    /// column-name dictionary); the newer form of NoteAttachmentCrypto.
    /// </summary>
    public class NoteCrypto
    {
        public bool IsPasswordProtected { get; private set; }
        public byte[] Salt { get; private set; }
        public int IterationCount { get; private set; }
        public byte[] WrappedKey { get; private set; }
        public byte[] InitializationVector { get; private set; }
        public byte[] AuthTag { get; private set; }
        public byte[] AssetInitializationVector { get; private set; }
        public byte[] AssetAuthTag { get; private set; }
        public byte[] FallbackInitializationVector { get; private set; }
        public byte[] FallbackAuthTag { get; private set; }
        public byte[] EncryptedValuesJSON { get; private set; }

        /// <summary>
        /// Null for a missing row and for a row that is not password protected, so a non-null
        /// result always means protected. Missing columns read as null.
        /// </summary>
        public static NoteCrypto CreateCrypto(Dictionary<string, object> row)
        {
            if (row == null) return null;
            var crypto = new NoteCrypto
            {
                IsPasswordProtected = ParserUtilities.PolishSQLBool(row.ValueOrDefault("ZISPASSWORDPROTECTED")),
                Salt = ParserUtilities.PolishRawSQLByte(row.ValueOrDefault("ZCRYPTOSALT")),
                IterationCount = ParserUtilities.PolishRawSQLInt(row.ValueOrDefault("ZCRYPTOITERATIONCOUNT")),
                WrappedKey = ParserUtilities.PolishRawSQLByte(row.ValueOrDefault("ZCRYPTOWRAPPEDKEY")),
                InitializationVector = ParserUtilities.PolishRawSQLByte(row.ValueOrDefault("ZCRYPTOINITIALIZATIONVECTOR")),
                AuthTag = ParserUtilities.PolishRawSQLByte(row.ValueOrDefault("ZCRYPTOTAG")),
                AssetInitializationVector = ParserUtilities.PolishRawSQLByte(row.ValueOrDefault("ZASSETCRYPTOINITIALIZATIONVECTOR")),
                AssetAuthTag = ParserUtilities.PolishRawSQLByte(row.ValueOrDefault("ZASSETCRYPTOTAG")),
                FallbackInitializationVector = ParserUtilities.PolishRawSQLByte(row.ValueOrDefault("ZFALLBACKIMAGECRYPTOINITIALIZATIONVECTOR")),
                FallbackAuthTag = ParserUtilities.PolishRawSQLByte(row.ValueOrDefault("ZFALLBACKIMAGECRYPTOTAG")),
                EncryptedValuesJSON = ParserUtilities.PolishRawSQLByte(row.ValueOrDefault("ZENCRYPTEDVALUESJSON"))
            };
            return crypto.IsPasswordProtected ? crypto : null;
        }
    }
}
