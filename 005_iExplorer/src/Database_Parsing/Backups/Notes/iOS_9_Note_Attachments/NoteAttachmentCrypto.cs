/*
 * Reads one note attachment row's password-protection flag and encryption parameters from an
 * SQLite result. The constructor reads every value by column name, which can carry a table prefix.
 * CreateCrypto wraps the constructor so that callers get null for rows that are not password
 * protected.
 */
using System;
using System.Data.SQLite;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes.iOS_9_Note_Attachments {
	public class NoteAttachmentCrypto {
		public bool IsPasswordProtected { get; private set; }

		public byte[] Salt { get; private set; }

        public int IterationCount { get; private set; }
		
		public byte[] InitializationVector { get; private set; }

        public byte[] WrappedKey { get; private set; }

        public byte[] AuthTag { get; private set; }

		public byte[] AssetInitializationVector { get; private set; }

        public byte[] AssetAuthTag { get; private set; }

		public byte[] EncryptedValuesJSON { get; private set; }

		/// <summary>
		/// An object comes back only for protected rows, so a null result stands for the
		/// unprotected case. The whole row is still read before that check.
		/// </summary>
		public static NoteAttachmentCrypto CreateCrypto(SQLiteDataReader reader, string prefix) {
			var crypto = new NoteAttachmentCrypto(reader, prefix);

			if (!crypto.IsPasswordProtected)
				return null;

			return crypto;
		}

		public NoteAttachmentCrypto(SQLiteDataReader reader, string prefix) {
			// A non-empty prefix gets a trailing dot, so "ZATT" gives "ZATT.ZCRYPTOSALT". A null
			// or empty prefix leaves the bare column names.
			prefix += String.IsNullOrEmpty(prefix)
				? ""
				: ".";

			var isPwdProtectedColName = $"{prefix}ZISPASSWORDPROTECTED";
			var saltColName = $"{prefix}ZCRYPTOSALT";
			var iterationColName = $"{prefix}ZCRYPTOITERATIONCOUNT";
			var wrappedKeyColName = $"{prefix}ZCRYPTOWRAPPEDKEY";
			var ivColName = $"{prefix}ZCRYPTOINITIALIZATIONVECTOR";
			var authTagColName = $"{prefix}ZCRYPTOTAG";
			var assetIVColName = $"{prefix}ZASSETCRYPTOINITIALIZATIONVECTOR";
			var assetAuthTagColName = $"{prefix}ZASSETCRYPTOTAG";
			var encValueJSONColName = $"{prefix}ZENCRYPTEDVALUESJSON";

			// The reader's current row must expose all nine columns under these names, because the
			// indexer throws for a name the result does not contain.
			IsPasswordProtected = ParserUtilities.PolishSQLBool(reader[isPwdProtectedColName]);
			Salt = ParserUtilities.PolishRawSQLByte(reader[saltColName]);
			IterationCount = ParserUtilities.PolishRawSQLInt(reader[iterationColName]);
			WrappedKey = ParserUtilities.PolishRawSQLByte(reader[wrappedKeyColName]);
			InitializationVector = ParserUtilities.PolishRawSQLByte(reader[ivColName]);
			AuthTag = ParserUtilities.PolishRawSQLByte(reader[authTagColName]);
			AssetInitializationVector = ParserUtilities.PolishRawSQLByte(reader[assetIVColName]);
			AssetAuthTag = ParserUtilities.PolishRawSQLByte(reader[assetAuthTagColName]);
			EncryptedValuesJSON = ParserUtilities.PolishRawSQLByte(reader[encValueJSONColName]);
		}

		public NoteAttachmentCrypto() {
		}
	}
}
