/*
 * Holds one decoded transcript segment: its text, a confidence value and its character range
 * within the full transcript.
 */
using iExplorer.Lib;

namespace iExplorer.Database_Parsing.Backups.Voicemail
{
    class VMVoicemailTranscriptSegment : ICoding
    {
        public string Substring { get; private set; }
        public float Confidence { get; private set; }
        public NSRange SubstringRange { get; private set; }

        public void Populate(Coder coder)
        {
            Substring = coder.DecodeString("substring");
            Confidence = coder.DecodeFloat("confidence");
            // The range is archived wrapped in an NSValue, so it is decoded as an object and then
            // unwrapped to an NSRange.
            SubstringRange = coder.DecodeObject<NSValue>("substringRange").RangeValue;
        }
    }
}
