/*
 * Wraps one row of the iOS 9 notes attachment table, plus optional linked media and preview rows,
 * and exposes their columns as typed properties. CreateAttachment reads the row's type identifier
 * and picks a concrete subclass, or returns null for any type it does not handle. An attachment
 * counts as password protected when crypto data can be built from any of the three rows. In that
 * case FileName returns the media UUID instead of the stored filename. Subclasses decide where the
 * file lives through Locator and Source.
 */
using System.Collections.Generic;
using iExplorer.Database_Parsing.Backups.Notes.iOS_9_Note_Attachments;

namespace iExplorer.Database_Parsing.Backups.Notes {
    public abstract class IOS9NoteAttachment {
        public enum SourceType {
            None,
            Media,
            Preview
        }
        
        public abstract NoteAttachmentLocator Locator { get; }
        public abstract SourceType Source { get; }
        
        protected Dictionary<string, object> AttachmentDbRow { get; set; }
        public Dictionary<string, object> MediaDbRow { get; set; }
        public Dictionary<string, object> PreviewDbRow { get; set; }
        
        /// <summary>
        /// Unlike the other accessors, this one indexes and casts directly, so it throws if
        /// AttachmentDbRow is null or has no Z_PK entry instead of yielding null.
        /// </summary>
        public long AttachmentID => (long) AttachmentDbRow["Z_PK"];
        
        public string UUID => (string) AttachmentDbRow?.ValueOrDefault("ZIDENTIFIER");
        public string TypeUTI => (string) AttachmentDbRow?.ValueOrDefault("ZTYPEUTI");

        public long? MediaRowID => (long?) AttachmentDbRow?.ValueOrDefault("ZMEDIA");
        public string MediaUUID => (string) MediaDbRow?.ValueOrDefault("ZIDENTIFIER");
        public string PreviewUUID => (string) PreviewDbRow?.ValueOrDefault("ZIDENTIFIER");
        
        /// <summary>
        /// For protected attachments the media row's UUID is used as the name on disk, so the
        /// ZFILENAME column is ignored.
        /// </summary>
        public string FileName => IsPasswordProtected ? MediaUUID : (string) MediaDbRow?.ValueOrDefault("ZFILENAME");
        public virtual string Title => (string) AttachmentDbRow?.ValueOrDefault("ZTITLE");
        

        /// <summary>
        /// Each read calls CreateCrypto again; nothing is cached, so IsPasswordProtected may build
        /// up to three crypto objects per call.
        /// </summary>
        public NoteCrypto BaseCrypto => NoteCrypto.CreateCrypto(AttachmentDbRow);
        public NoteCrypto MediaCrypto => NoteCrypto.CreateCrypto(MediaDbRow);
        public NoteCrypto PreviewCrypto => NoteCrypto.CreateCrypto(PreviewDbRow);

        /// <summary>
        /// The check short-circuits: if the attachment row alone yields crypto, the media and
        /// preview rows are never examined.
        /// </summary>
        public bool IsPasswordProtected => BaseCrypto != null || MediaCrypto != null || PreviewCrypto != null;
        
        
        public static bool IsDrawingType(string utiString) {
            return utiString == "com.apple.drawing" || utiString == "com.apple.drawing.2";
        }
        
        /// <summary> Factory method for creating a note attachment from an iOS 9 database row. </summary>
        public static IOS9NoteAttachment CreateAttachment(Dictionary<string, object> attachmentDbRow) {
            // The dictionary indexer throws KeyNotFoundException if the row has no ZTYPEUTI
            // column, and ToString throws if the value is null.
            string uti = attachmentDbRow["ZTYPEUTI"].ToString();
            switch (uti) {
                case "public.url":
                    return new UrlNoteAttachment {AttachmentDbRow = attachmentDbRow};
                case "com.apple.m4a-audio":
                    return new AudioNoteAttachment {AttachmentDbRow = attachmentDbRow};
                case "com.apple.quicktime-movie":
                    return new VideoNoteAttachment {AttachmentDbRow = attachmentDbRow};

                case "public.jpeg":
                case "com.apple.notes.sketch":
                // This pattern case sends both drawing identifiers to the image class; any
                // unlisted UTI falls through to null, so callers must skip null results.
                case var utiString when IsDrawingType(utiString):
                    return new ImageNoteAttachment {AttachmentDbRow = attachmentDbRow};
                
                default:
                    return null;
            }
        }
    }
}
