using System.Collections.Generic;
using ProtoBuf;

namespace iExplorer.Notes
{
    // The protocol buffer layout of a note's body in NoteStore.sqlite (ZICNOTEDATA.ZDATA, gzipped):
    // the note text and its runs of formatting, each run covering `length` characters.

    [ProtoContract]
    public class ProtoBufNote
    {
        [ProtoMember(2)] public NoteDocument content { get; set; }
    }

    [ProtoContract]
    public class NoteDocument
    {
        [ProtoMember(2)] public int version { get; set; }
        [ProtoMember(3)] public NoteDetails details { get; set; }
    }

    [ProtoContract]
    public class NoteDetails
    {
        [ProtoMember(2)] public string text { get; set; } = "";
        [ProtoMember(5)] public List<ContentDetails> content { get; set; } = new List<ContentDetails>();
    }

    /// <summary>
    /// One run of the text: its length in characters and its paragraph style, font, bold/italic
    /// flags (fontAttributes: 1 bold, 2 italic), underline, link and attachment.
    /// </summary>
    [ProtoContract]
    public class ContentDetails
    {
        [ProtoMember(1)] public int length { get; set; }
        [ProtoMember(2)] public FormattingDetails formatting { get; set; }
        [ProtoMember(3)] public FontInfo fontInfo { get; set; }
        [ProtoMember(5)] public int fontAttributes { get; set; }
        [ProtoMember(6)] public int underline { get; set; }
        [ProtoMember(7)] public int strikethrough { get; set; }
        [ProtoMember(9)] public string hyperlink { get; set; }
        [ProtoMember(12)] public ObjectInfo objectInfo { get; set; }
    }

    /// <summary>
    /// The paragraph style of a run: textStyle (0 title, 1 heading, …, 100 and up: lists) only
    /// when the note gives one, and the checkbox of a checklist line.
    /// </summary>
    [ProtoContract]
    public class FormattingDetails
    {
        [ProtoMember(1)] private int? TextStyleValue { get; set; }
        [ProtoMember(2)] public int alignment { get; set; }
        [ProtoMember(4)] public int indent { get; set; }
        [ProtoMember(5)] public CheckboxInfo checkboxInfo { get; set; }

        public int textStyle => TextStyleValue ?? -1;
        public bool textStyleSpecified => TextStyleValue.HasValue;
    }

    [ProtoContract]
    public class CheckboxInfo
    {
        [ProtoMember(1)] public byte[] uuid { get; set; }
        [ProtoMember(2)] public bool state { get; set; }
    }

    [ProtoContract]
    public class FontInfo
    {
        [ProtoMember(1)] public string fontName { get; set; }
        [ProtoMember(2)] public float pointSize { get; set; }
    }

    /// <summary>
    /// An attachment at this place of the text: its identifier (ZIDENTIFIER of the attachment
    /// row) and type.
    /// </summary>
    [ProtoContract]
    public class ObjectInfo
    {
        [ProtoMember(1)] public string uuid { get; set; }
        [ProtoMember(2)] public string type { get; set; }
    }
}
