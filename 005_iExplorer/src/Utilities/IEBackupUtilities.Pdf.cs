using System.Collections.Generic;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace iExplorer.Utilities
{
    internal partial class IEBackupUtilities
    {
        /// <summary>
        /// Joins PDF files, in the order given, into one file at targetPath (replacing it).
        /// </summary>
        public static void ConcatenatePDFs(IEnumerable<string> pdfPaths, string targetPath)
        {
            using (var target = new PdfDocument())
            {
                foreach (var path in pdfPaths)
                {
                    using (var source = PdfReader.Open(path, PdfDocumentOpenMode.Import))
                    {
                        foreach (PdfPage page in source.Pages)
                            target.AddPage(page);
                    }
                }
                target.Save(targetPath);
            }
        }
    }
}
