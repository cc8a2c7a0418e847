// Stand-in for PDFsharp's XPS converter (PdfSharp.Xps, not served here): turns the pages of an
// XPS document (the zip package WPF writes) into a PDF with PDFsharp. It draws what the program's
// pages hold: the text runs (Glyphs, in Arial, bold or italic as their embedded font is), the
// images (ImageBrush fills) and solid rectangles, placed by the RenderTransform of each element
// and its Canvases; other vector shapes are drawn as their bounding boxes (outlined where they
// have a Stroke).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using PdfSharp.Drawing;
using PdfSharp.Pdf;

namespace PdfSharp.Xps
{
    public static class XpsConverter
    {
        static readonly Dictionary<string, byte[]> ImageCache = new Dictionary<string, byte[]>();
        static readonly Dictionary<string, XFontStyle> FontStyleCache = new Dictionary<string, XFontStyle>();

        /// <summary>
        /// Writes page by page the document at docIndex of the XPS file to a PDF file.
        /// tempDirectory receives nothing: the images are read from the package in memory.
        /// </summary>
        public static void Convert(string xpsFilename, string pdfFilename, int docIndex, string tempDirectory = null)
        {
            using (var zip = ZipFile.OpenRead(xpsFilename))
            using (var pdf = new PdfDocument())
            {
                foreach (var pagePart in PageParts(zip, docIndex))
                {
                    var page = XDocument.Load(Entry(zip, pagePart).Open()).Root;
                    var pdfPage = pdf.AddPage();
                    pdfPage.Width = XUnit.FromPoint(Number(page, "Width", 816) * 0.75);
                    pdfPage.Height = XUnit.FromPoint(Number(page, "Height", 1056) * 0.75);
                    using (var gfx = XGraphics.FromPdfPage(pdfPage))
                    {
                        gfx.ScaleTransform(0.75); // XPS units are 1/96 inch, PDF points 1/72
                        DrawChildren(gfx, zip, pagePart, page);
                    }
                }
                if (pdf.PageCount == 0) pdf.AddPage();
                pdf.Save(pdfFilename);
            }
        }

        public static void ClearImageCache()
        {
            ImageCache.Clear();
            FontStyleCache.Clear();
        }

        /// <summary>
        /// The page parts of one document, in order: sequence (.fdseq) → document (.fdoc) → pages.
        /// </summary>
        static List<string> PageParts(ZipArchive zip, int docIndex)
        {
            var sequence = zip.Entries.FirstOrDefault(e => e.FullName.EndsWith(".fdseq", StringComparison.OrdinalIgnoreCase));
            var documents = sequence == null
                ? zip.Entries.Where(e => e.FullName.EndsWith(".fdoc", StringComparison.OrdinalIgnoreCase)).Select(e => e.FullName).ToList()
                : XDocument.Load(sequence.Open()).Root.Elements().Where(e => e.Name.LocalName == "DocumentReference")
                    .Select(e => Resolve(sequence.FullName, (string)e.Attribute("Source"))).ToList();
            if (docIndex >= documents.Count) return new List<string>();
            var document = documents[docIndex];
            return XDocument.Load(Entry(zip, document).Open()).Root.Elements().Where(e => e.Name.LocalName == "PageContent")
                .Select(e => Resolve(document, (string)e.Attribute("Source"))).ToList();
        }

        /// <summary>
        /// Draws each Canvas, Glyphs and Path under parent in the space of its own RenderTransform
        /// (an attribute or a MatrixTransform property element), inside its parents' transforms.
        /// </summary>
        static void DrawChildren(XGraphics gfx, ZipArchive zip, string part, XElement parent)
        {
            foreach (var e in parent.Elements())
            {
                gfx.Save();
                gfx.MultiplyTransform(Matrix(e, "RenderTransform"));
                switch (e.Name.LocalName)
                {
                    case "Canvas":
                        DrawChildren(gfx, zip, part, e);
                        break;
                    case "Glyphs":
                        var text = (string)e.Attribute("UnicodeString");
                        if (string.IsNullOrEmpty(text)) break;
                        if (text.StartsWith("{}")) text = text.Substring(2);
                        var size = Math.Max(1, Number(e, "FontRenderingEmSize", 12));
                        var simulations = (string)e.Attribute("StyleSimulations") ?? "";
                        var style = FontStyle(zip, part, (string)e.Attribute("FontUri"))
                            | (simulations.Contains("Bold") ? XFontStyle.Bold : XFontStyle.Regular) | (simulations.Contains("Italic") ? XFontStyle.Italic : XFontStyle.Regular);
                        gfx.DrawString(text, new XFont("Arial", size, style), new XSolidBrush(Color(Brush(e, "Fill"))),
                            new XPoint(Number(e, "OriginX", 0), Number(e, "OriginY", 0)), XStringFormats.BaseLineLeft);
                        break;
                    case "Path":
                        DrawPath(gfx, zip, part, e);
                        break;
                }
                gfx.Restore();
            }
        }

        static void DrawPath(XGraphics gfx, ZipArchive zip, string part, XElement path)
        {
            var points = Points((string)path.Attribute("Data") ?? (string)Property(path, "Data")?.Attribute("Figures"));
            var image = Property(path, "Fill");
            if (image?.Name.LocalName == "ImageBrush")
            {
                var viewport = ((string)image.Attribute("Viewport") ?? "").Split(new[] { ',', ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
                var source = Resolve(part, (string)image.Attribute("ImageSource"));
                if (!ImageCache.TryGetValue(source, out var bytes))
                {
                    using (var ms = new MemoryStream())
                    {
                        Entry(zip, source).Open().CopyTo(ms);
                        ImageCache[source] = bytes = ms.ToArray();
                    }
                }
                if (points.Count > 0) gfx.IntersectClip(Bounds(points)); // the image fills the path's area only
                gfx.MultiplyTransform(Matrix(image, "Transform"));
                if (viewport.Length == 4)
                    using (var img = XImage.FromStream(new MemoryStream(bytes)))
                        gfx.DrawImage(img, viewport[0], viewport[1], viewport[2], viewport[3]);
                return;
            }
            if (points.Count == 0) return;
            var fill = Brush(path, "Fill");
            if (fill != null) gfx.DrawRectangle(new XSolidBrush(Color(fill)), Bounds(points));
            var stroke = Brush(path, "Stroke");
            if (stroke != null) gfx.DrawRectangle(new XPen(Color(stroke), Number(path, "StrokeThickness", 1)), Bounds(points));
        }

        /// <summary>
        /// Bold and italic as the run's embedded font gives them (its 'head' table's macStyle; WPF
        /// writes a bold or italic face as its own font, simulating neither). An obfuscated font
        /// (.odttf) has its first 32 bytes XORed with the GUID of its part name, as the XPS spec says.
        /// </summary>
        static XFontStyle FontStyle(ZipArchive zip, string part, string fontUri)
        {
            if (string.IsNullOrEmpty(fontUri)) return XFontStyle.Regular;
            var source = Resolve(part, fontUri.Split('#')[0]);
            if (FontStyleCache.TryGetValue(source, out var style)) return style;
            byte[] font;
            using (var ms = new MemoryStream())
            {
                Entry(zip, source).Open().CopyTo(ms);
                font = ms.ToArray();
            }
            var guid = Path.GetFileNameWithoutExtension(source).Trim('{', '}').Replace("-", "");
            if (source.EndsWith(".odttf", StringComparison.OrdinalIgnoreCase) && guid.Length == 32 && font.Length >= 32)
                for (var i = 0; i < 32; i++) font[i] ^= System.Convert.ToByte(guid.Substring((15 - i % 16) * 2, 2), 16);
            style = XFontStyle.Regular;
            for (var record = 12; record + 16 <= font.Length && record < 12 + 16 * (font[4] << 8 | font[5]); record += 16)
            {
                if (System.Text.Encoding.ASCII.GetString(font, record, 4) != "head") continue;
                var offset = font[record + 8] << 24 | font[record + 9] << 16 | font[record + 10] << 8 | font[record + 11];
                if (offset >= 0 && offset + 46 <= font.Length) style = (XFontStyle)(font[offset + 45] & 3); // macStyle: bit 0 bold, bit 1 italic
            }
            return FontStyleCache[source] = style;
        }

        static XRect Bounds(List<XPoint> points)
        {
            double x0 = points.Min(p => p.X), y0 = points.Min(p => p.Y);
            return new XRect(x0, y0, points.Max(p => p.X) - x0, points.Max(p => p.Y) - y0);
        }

        /// <summary>
        /// The property element "Parent.name" of an element (e.g. &lt;Path.Fill&gt;), if it has one.
        /// </summary>
        static XElement Property(XElement e, string name)
            => e.Elements().FirstOrDefault(x => x.Name.LocalName == e.Name.LocalName + "." + name)?.Elements().FirstOrDefault();

        /// <summary>
        /// A brush's colour, given as an attribute ("#FF000000") or as a SolidColorBrush property element.
        /// </summary>
        static string Brush(XElement e, string name)
        {
            var brush = Property(e, name);
            return (string)e.Attribute(name) ?? (brush?.Name.LocalName == "SolidColorBrush" ? (string)brush.Attribute("Color") : null);
        }

        /// <summary>
        /// The end and control points of a path's data ("F1 M 0,0 L 10,0 H 20 V 5 C … A … z"), each
        /// command read with its own number of values (a lower-case one relative to the current point),
        /// the fill rule ("F0"/"F1") dropped; their bounds hold the shape.
        /// </summary>
        static List<XPoint> Points(string data)
        {
            var points = new List<XPoint>();
            var arity = new Dictionary<char, int> { ['M'] = 2, ['L'] = 2, ['T'] = 2, ['H'] = 1, ['V'] = 1, ['C'] = 6, ['Q'] = 4, ['S'] = 4, ['A'] = 7 };
            XPoint current = new XPoint(0, 0), start = current;
            var command = 'M';
            var args = new List<double>();
            foreach (Match token in Regex.Matches(Regex.Replace(data ?? "", @"^\s*F\s*[01]", ""), @"[A-Za-z]|[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?"))
            {
                if (char.IsLetter(token.Value[0]))
                {
                    command = token.Value[0];
                    if (char.ToUpper(command) == 'Z') current = start;
                    args.Clear();
                    continue;
                }
                args.Add(double.Parse(token.Value, NumberStyles.Float, CultureInfo.InvariantCulture));
                var upper = char.ToUpper(command);
                if (!arity.TryGetValue(upper, out var n) || args.Count < n) continue;
                var origin = command == upper ? new XPoint(0, 0) : current;
                if (upper == 'H') current = new XPoint(origin.X + args[0], current.Y);
                else if (upper == 'V') current = new XPoint(current.X, origin.Y + args[0]);
                else
                {
                    for (var i = upper == 'A' ? 5 : 0; i + 1 < n; i += 2) points.Add(new XPoint(origin.X + args[i], origin.Y + args[i + 1]));
                    current = points[points.Count - 1];
                }
                if (upper == 'M') start = current;
                points.Add(current);
                args.Clear();
            }
            return points;
        }

        /// <summary>
        /// An element's transform ("m11,m12,m21,m22,offsetX,offsetY" as an attribute or a
        /// MatrixTransform property element); identity when it has none.
        /// </summary>
        static XMatrix Matrix(XElement e, string name)
        {
            var m = ((string)e.Attribute(name) ?? (string)Property(e, name)?.Attribute("Matrix") ?? "")
                .Split(new[] { ',', ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
            return m.Length == 6 ? new XMatrix(m[0], m[1], m[2], m[3], m[4], m[5]) : XMatrix.Identity;
        }

        static XColor Color(string value)
        {
            if (string.IsNullOrEmpty(value) || !value.StartsWith("#")) return XColors.Black;
            var hex = value.Substring(1);
            if (hex.Length == 6) hex = "FF" + hex;
            var argb = uint.Parse(hex, NumberStyles.HexNumber);
            return XColor.FromArgb((int)(argb >> 24), (int)((argb >> 16) & 0xFF), (int)((argb >> 8) & 0xFF), (int)(argb & 0xFF));
        }

        static double Number(XElement e, string attribute, double fallback)
            => double.TryParse((string)e.Attribute(attribute), NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : fallback;

        static ZipArchiveEntry Entry(ZipArchive zip, string part)
            => zip.GetEntry(part.TrimStart('/')) ?? zip.Entries.First(e => string.Equals(e.FullName, part.TrimStart('/'), StringComparison.OrdinalIgnoreCase));

        /// <summary>
        /// A part name relative to the part that names it ("Pages/1.fpage" from
        /// "/Documents/1/FixedDocument.fdoc" is "/Documents/1/Pages/1.fpage").
        /// </summary>
        static string Resolve(string basePart, string source)
        {
            if (source.StartsWith("/")) return source;
            var dir = "/" + basePart.TrimStart('/');
            dir = dir.Substring(0, dir.LastIndexOf('/') + 1);
            return new Uri(new Uri("http://x" + dir), source).AbsolutePath;
        }
    }
}
