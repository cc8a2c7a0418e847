/*
 * Wraps one attachment row from the older notes database and builds its backup locator in
 * HomeDomain from the store's base UUID, the row's primary key and its filename.
 */
using System.Collections.Generic;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes {
    public class LegacyNoteAttachment {
        private string BaseUUID { get; }
        private Dictionary<string, object> DbRow { get; }

        public long SimpleID => (long) DbRow["Z_PK"];
        public string AttachmentUUID => DbRow.ValueOrDefault("ZCONTENTID").ToString();
        public string FileName => DbRow.ValueOrDefault("ZFILENAME").ToString();
        public string MimeType => DbRow.ValueOrDefault("ZMIMETYPE").ToString();

        public LegacyNoteAttachment(string baseUUID, Dictionary<string, object> dbRow) {
            BaseUUID = baseUUID;
            DbRow = dbRow;
        }

        public FSILocator Locator {
            get {
                var domain = "HomeDomain";
                var basePath = "/Library/Notes/attachments";
                // Example: BaseUUID "ABC" and Z_PK 12 give
                // "x-coredata:%2F%2FABC%2FNoteAttachment%2Fp12". The %2F escapes keep the object
                // ID a single path segment, with FileName placed beneath it.
                var id = $"x-coredata:%2F%2F{BaseUUID}%2FNoteAttachment%2Fp{SimpleID}";
                return new FSILocator(domain, MPUtilities.CombineDevicePath(basePath, id, FileName));
            }
        }
    }
}
