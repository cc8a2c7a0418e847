/*
 * Base for voice memos from databases or the plist. Subclasses override the getters, and this
 * class supplies the shared export date suffix.
 */
using System;

namespace iExplorer.Database_Parsing.Backups.Voice_Memos
{
    public abstract class VoiceMemo
    {
        public virtual string Path { get; }
        public virtual string Title { get; }
        public virtual DateTime? DateCreated { get; }
        public virtual double? Duration { get; }
        public virtual string ExportTitle { get; }

        /// <summary>
        /// Formats DateCreated with its default ToString inside parentheses. Without a date the
        /// suffix is empty.
        /// </summary>
        protected string DateStringForExport => (DateCreated.HasValue) ? " (" + DateCreated + ")" : ""; 
    }
}
