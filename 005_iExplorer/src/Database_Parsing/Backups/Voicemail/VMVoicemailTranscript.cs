/*
 * Holds a voicemail transcription decoded by a Coder: the full transcript text and its ordered
 * segments.
 */
using System.Collections.Generic;
using iExplorer.Lib;

namespace iExplorer.Database_Parsing.Backups.Voicemail
{
    class VMVoicemailTranscript : ICoding
    {
        public string TranscriptionString { get; private set; }
        public List<VMVoicemailTranscriptSegment> Segments { get; private set; }

        /// <summary>
        /// Decodes from the "transcriptionString" and "segments" keys.
        /// </summary>
        public void Populate(Coder coder)
        {
            TranscriptionString = coder.DecodeString("transcriptionString");
            Segments = coder.DecodeArray<VMVoicemailTranscriptSegment>("segments");
        }
    }
}
