/*
 * Builds a voice memo from an entry in the recordings manifest plist. The path and creation time
 * come from the file name, and the title comes from the stored name.
 */
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Voice_Memos
{
    public class PListVoiceMemo : VoiceMemo
    {
        private string FileName { get; set; }
        private string Name { get; set; }

        public PListVoiceMemo(string fileName, string name)
        {
            FileName = fileName;
            Name = name;
        }

        public override string Path => "/Media/Recordings/" + FileName;
        public override string Title => Name ?? "Recording";
        /// <summary>
        /// The first 15 characters must read as "yyyyMMdd HHmmss". A shorter file name makes
        /// Substring throw.
        /// </summary>
        public override System.DateTime? DateCreated => FileName.Substring(0, 15).ToDate("yyyyMMdd HHmmss");
        public override double? Duration => null;
        /// <summary>
        /// The date suffix is added only to the "Recording" fallback, not to a stored name.
        /// </summary>
        public override string ExportTitle => Name ?? "Recording" + DateStringForExport;
    }
}
