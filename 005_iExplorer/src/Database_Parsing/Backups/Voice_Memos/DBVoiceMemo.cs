/*
 * Adapts one row of a voice memo table to VoiceMemo. VoiceMemosDatabase reads these rows from
 * ZCLOUDRECORDING and ZRECORDING. Titles come from a custom label, or else from the preset enum's
 * humanized name.
 */
using Humanizer;
using iExplorer.Utilities;
using System;
using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.Voice_Memos
{
    public class DBVoiceMemo : VoiceMemo
    {
        private Dictionary<string, object> DBRow { get; set; }
        public DBVoiceMemo(Dictionary<string, object> dbRow)
        {
            DBRow = dbRow;
        }

        private string RawPath => (string)DBRow.ValueOrDefault("ZPATH") ?? "";
        private long? LabelPreset => (long?)DBRow.ValueOrDefault("ZLABELPRESET");
        private string CustomLabel => (string)DBRow.ValueOrDefault("ZCUSTOMLABEL");
        private string PresetTitle
        {
            get
            {
                // With no preset, or a preset of Unknown, the title is "Recording". Otherwise the
                // enum name is humanized in title case.
                if (!LabelPreset.HasValue) return "Recording";
                MPVoiceMemoType memoType = (MPVoiceMemoType)LabelPreset.Value;
                return memoType == MPVoiceMemoType.Unknown ? "Recording" : memoType.ToString().Humanize(LetterCasing.Title);
            }
        }

        /// <summary>
        /// Removes "/var/mobile", so "/var/mobile/Media/Recordings/a.m4a" becomes
        /// "/Media/Recordings/a.m4a". That is the same form PListVoiceMemo produces, which lets
        /// paths from both sources compare equal.
        /// </summary>
        public override string Path => RawPath.Replace("/var/mobile", "");
        public override string Title => CustomLabel ?? PresetTitle;
        public override System.DateTime? DateCreated => MPUtilities.GetSqlDate2001("ZDATE", DBRow);
        public override double? Duration => (double?)DBRow.ValueOrDefault("ZDURATION");
        /// <summary>
        /// By operator precedence, the date suffix is added only to the preset title, never to a
        /// custom label.
        /// </summary>
        public override string ExportTitle => (CustomLabel ?? PresetTitle + DateStringForExport);
    }
}
