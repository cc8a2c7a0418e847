// Stand-in for PDFsharp's XPS converter (PdfSharp.Xps, not served here): turns the pages of an
// XPS document (the zip package WPF writes) into a PDF with PDFsharp. It draws what the program's
// pages hold: the text runs (Glyphs), the images (ImageBrush fills) and solid rectangles, placed
// by their Canvas offsets; other vector shapes are drawn as their bounding boxes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Xml.Linq;
using PdfSharp.Drawing;
using PdfSharp.Pdf;

namespace PdfSharp.Xps
{
    public static class XpsConverter
    {
        static readonly Dictionary<string, byte[]> ImageCache = new Dictionary<string, byte[]>();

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
                        DrawChildren(gfx, zip, pagePart, page, 0, 0);
                }
                if (pdf.PageCount == 0) pdf.AddPage();
                pdf.Save(pdfFilename);
            }
        }

        public static void ClearImageCache() => ImageCache.Clear();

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

        static void DrawChildren(XGraphics gfx, ZipArchive zip, string part, XElement parent, double dx, double dy)
        {
            foreach (var e in parent.Elements())
            {
                switch (e.Name.LocalName)
                {
                    case "Canvas":
                        var offset = Offset((string)e.Attribute("RenderTransform"));
                        DrawChildren(gfx, zip, part, e, dx + offset.X, dy + offset.Y);
                        break;
                    case "Glyphs":
                        var text = (string)e.Attribute("UnicodeString");
                        if (string.IsNullOrEmpty(text)) break;
                        if (text.StartsWith("{}")) text = text.Substring(2);
                        var size = Math.Max(1, Number(e, "FontRenderingEmSize", 12) * 0.75);
                        var style = ((string)e.Attribute("StyleSimulations") ?? "").Contains("Bold") ? XFontStyle.Bold : XFontStyle.Regular;
                        gfx.DrawString(text, new XFont("Arial", size, style), new XSolidBrush(Color((string)e.Attribute("Fill"))),
                            new XPoint((dx + Number(e, "OriginX", 0)) * 0.75, (dy + Number(e, "OriginY", 0)) * 0.75), XStringFormats.BaseLineLeft);
                        break;
                    case "Path":
                        DrawPath(gfx, zip, part, e, dx, dy);
                        break;
                }
            }
        }

        static void DrawPath(XGraphics gfx, ZipArchive zip, string part, XElement path, double dx, double dy)
        {
            var points = Points((string)path.Attribute("Data"));
            var image = path.Descendants().FirstOrDefault(x => x.Name.LocalName == "ImageBrush");
            if (image != null)
            {
                var viewport = ((string)image.Attribute("Viewport") ?? "").Split(',').Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
                var source = Resolve(part, (string)image.Attribute("ImageSource"));
                if (!ImageCache.TryGetValue(source, out var bytes))
                {
                    using (var ms = new MemoryStream())
                    {
                        Entry(zip, source).Open().CopyTo(ms);
                        ImageCache[source] = bytes = ms.ToArray();
                    }
                }
                if (viewport.Length == 4)
                    using (var img = XImage.FromStream(new MemoryStream(bytes)))
                        gfx.DrawImage(img, (dx + viewport[0]) * 0.75, (dy + viewport[1]) * 0.75, viewport[2] * 0.75, viewport[3] * 0.75);
                return;
            }
            var fill = (string)path.Attribute("Fill");
            if (fill == null || points.Count == 0) return;
            double x0 = points.Min(p => p.X), y0 = points.Min(p => p.Y), x1 = points.Max(p => p.X), y1 = points.Max(p => p.Y);
            gfx.DrawRectangle(new XSolidBrush(Color(fill)), (dx + x0) * 0.75, (dy + y0) * 0.75, (x1 - x0) * 0.75, (y1 - y0) * 0.75);
        }

        /// <summary>
        /// The coordinates of a path's data ("M 0,0 L 10,0 …"), letters dropped.
        /// </summary>
        static List<XPoint> Points(string data)
        {
            var numbers = (data ?? "").Split(new[] { ' ', ',', 'M', 'L', 'H', 'V', 'C', 'Q', 'A', 'Z', 'z', 'F', 'm', 'l' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(s => double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : double.NaN).Where(v => !double.IsNaN(v)).ToList();
            var points = new List<XPoint>();
            for (var i = 0; i + 1 < numbers.Count; i += 2) points.Add(new XPoint(numbers[i], numbers[i + 1]));
            return points;
        }

        static XPoint Offset(string matrix)
        {
            var m = (matrix ?? "").Split(',');
            return m.Length == 6
                ? new XPoint(double.Parse(m[4], CultureInfo.InvariantCulture), double.Parse(m[5], CultureInfo.InvariantCulture))
                : new XPoint(0, 0);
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
