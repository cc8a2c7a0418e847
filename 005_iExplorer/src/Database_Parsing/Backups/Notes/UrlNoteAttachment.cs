/*
 * Adds URL behaviour to an iOS 9 attachment. The URL and title come from row columns, or, for
 * protected attachments, from values that DecryptProperties extracts from encrypted JSON; until
 * that call they are null. The locator points at a PNG preview in the notes group container when a
 * preview row exists.
 */
using System;
using System.Web.Script.Serialization;
using iExplorer.Database_Parsing.Backups.Notes.iOS_9_Note_Attachments;

namespace iExplorer.Database_Parsing.Backups.Notes {
    public class UrlNoteAttachment : IOS9NoteAttachment {
        /// <summary>
        /// For a protected attachment this stays null until DecryptProperties has run successfully.
        /// </summary>
        public string Url => IsPasswordProtected ? DecryptedUrl : (string) AttachmentDbRow?.ValueOrDefault("ZURLSTRING");
        public override string Title => IsPasswordProtected ? DecryptedTitle : base.Title;
        /// <summary>
        /// Uri's constructor throws for a null Url and throws UriFormatException for a relative
        /// one, so read this only after Url is known to be absolute.
        /// </summary>
        public string Summary => new Uri(Url).Host;
        public override SourceType Source => PreviewUUID != null ? SourceType.Preview : SourceType.None;

        public override NoteAttachmentLocator Locator {
            get {
                if (Source != SourceType.Preview) {
                    return null;
                }

                // Example: PreviewUUID "P1" gives "P1.png", or "P1.png.encrypted" when protected.
                string previewFileName = PreviewUUID + ".png" + (IsPasswordProtected ? ".encrypted" : "");
                string previewPath = Ext.UriCombine("/Previews", new[] {previewFileName});
                return new NoteAttachmentLocator("AppDomainGroup-group.com.apple.notes", previewPath, this);
            }
        }
        
        
        private string DecryptedUrl { get; set; }
        private string DecryptedTitle { get; set; }
        
        public void DecryptProperties(NoteDecryptor decryptor) {
            if (BaseCrypto == null) {
                return;
            }

            // DecryptData returns null without a verified key or on a failed tag, and GetString
            // then throws ArgumentNullException.
            byte[] json = decryptor.DecryptData(BaseCrypto.EncryptedValuesJSON, BaseCrypto);
            string jsonString = System.Text.Encoding.UTF8.GetString(json);
            
            var serializer = new JavaScriptSerializer();
            var dict = (System.Collections.Generic.Dictionary<string, object>) serializer.DeserializeObject(jsonString);
            // The indexer throws KeyNotFoundException if the decrypted JSON lacks either key.
            DecryptedUrl = (string) dict["urlString"];
            DecryptedTitle = (string) dict["title"];
        }
    }
}
