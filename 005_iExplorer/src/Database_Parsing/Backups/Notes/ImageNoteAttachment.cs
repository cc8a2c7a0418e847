/*
 * Reads an image attachment's orientation, crop rectangle, storage source and device file location
 * from the attachment's database row. Source picks Media, Preview or None from which UUIDs are
 * present. Locator builds a path inside the notes app-group domain that matches that source, or
 * returns null when no branch applies.
 */
using iExplorer.Database_Parsing.Backups.Notes.iOS_9_Note_Attachments;
using iExplorer.Utilities;
using System.Windows;

namespace iExplorer.Database_Parsing.Backups.Notes
{
    public class ImageNoteAttachment : IOS9NoteAttachment
    {
        public MPUtilities.ImageOrientation Orientation
        {
            get
            {
                // A missing ZORIENTATION value reads as 0 and is cast through int to the enum.
                return (MPUtilities.ImageOrientation)(int)((long?)AttachmentDbRow.ValueOrDefault("ZORIENTATION") ?? 0L);
            }
        }

        public Rect CropRect
        {
            get
            {
                // Each missing column becomes 0, so a row with none of these values gives an empty
                // rectangle at the origin.
                double x = (double?)AttachmentDbRow.ValueOrDefault("ZORIGINX") ?? 0d;
                double y = (double?)AttachmentDbRow.ValueOrDefault("ZORIGINY") ?? 0d;
                double w = (double?)AttachmentDbRow.ValueOrDefault("ZSIZEWIDTH") ?? 0d;
                double h = (double?)AttachmentDbRow.ValueOrDefault("ZSIZEHEIGHT") ?? 0d;

                return new Rect(x, y, w, h);
            }
        }

        public override NoteAttachmentLocator Locator
        {
            get
            {
                if (Source == SourceType.Media)
                {
                    string path = MPUtilities.CombineDevicePath(new string[] { "/Media", MediaUUID, FileName });

                    return new NoteAttachmentLocator("AppDomainGroup-group.com.apple.notes", path, this);
                }
                if (Source == SourceType.Preview)
                {
                    // For example, PreviewUUID "abc" on a password-protected note gives
                    // "abc.png.encrypted" under /Previews.
                    string pathChunk = $"{PreviewUUID}.png{(IsPasswordProtected ? ".encrypted" : "")}";
                    string path = "/Previews".UriCombine(pathChunk);

                    return new NoteAttachmentLocator("AppDomainGroup-group.com.apple.notes", path, this);
                }
                // A drawing with neither source falls back to a JPEG named by the attachment's own
                // UUID.
                if (Source == SourceType.None && IOS9NoteAttachment.IsDrawingType(TypeUTI))
                {
                    string pathChunk = $"{UUID}.jpg{(IsPasswordProtected ? ".encrypted" : "")}";
                    string path = "/FallbackImages".UriCombine(pathChunk);

                    return new NoteAttachmentLocator("AppDomainGroup-group.com.apple.notes", path, this);
                }

                return null;
            }
        }

        // If it has a Media UUID, it's located in the Media file
        public override SourceType Source
        {
            get
            {
                // A sketch skips this branch even when it has a MediaUUID, so it can resolve
                // through its preview instead.
                if (MediaUUID != null && TypeUTI != "com.apple.notes.sketch")
                {
                    return SourceType.Media;
                }
                if (PreviewUUID != null)
                {
                    return SourceType.Preview;
                }

                return SourceType.None;
            }
        }
    }
}
