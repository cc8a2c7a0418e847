// Stand-in for the Emojione library (not served): the one call the messages view makes, whether a
// message's text is only a few emoji (shown large), worked out from the text's code points.
using System.Globalization;

namespace Emojione
{
    public static class Emojione
    {
        /// <summary>
        /// True when the text is one to three emoji and nothing else (skin tones, joiners and
        /// variation selectors belong to the emoji before them).
        /// </summary>
        public static bool IsShortEmojiOnlySequence(string text)
        {
            if (string.IsNullOrWhiteSpace(text)) return false;
            int count = 0;
            var elements = StringInfo.GetTextElementEnumerator(text.Trim());
            while (elements.MoveNext())
            {
                string element = (string)elements.Current;
                if (!IsEmoji(element)) return false;
                count++;
            }
            return count > 0 && count <= 3;
        }

        static bool IsEmoji(string element)
        {
            for (int i = 0; i < element.Length; i += char.IsSurrogatePair(element, i) ? 2 : 1)
            {
                int cp = char.ConvertToUtf32(element, i);
                if (cp == 0x200D || (cp >= 0xFE00 && cp <= 0xFE0F) || (cp >= 0x1F3FB && cp <= 0x1F3FF) || cp == 0x20E3) continue;
                bool emoji = (cp >= 0x1F000 && cp <= 0x1FAFF) || (cp >= 0x2600 && cp <= 0x27BF) || (cp >= 0x2300 && cp <= 0x23FF)
                    || (cp >= 0x2B00 && cp <= 0x2BFF) || cp == 0x00A9 || cp == 0x00AE || cp == 0x203C || cp == 0x2049 || cp == 0x2122
                    || (cp >= 0x2190 && cp <= 0x21FF) || (cp >= 0xE0020 && cp <= 0xE007F);
                if (!emoji) return false;
            }
            return true;
        }
    }
}
