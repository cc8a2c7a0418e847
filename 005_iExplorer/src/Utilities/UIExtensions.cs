using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace iExplorer.Utilities
{
    /// <summary>
    /// Extensions the windows use: key text and error messages.
    /// </summary>
    public static class UIExtensions
    {
        public static string RemoveNonAlphaNumericChars(this string text)
            => text == null ? null : Regex.Replace(text, "[^a-zA-Z0-9]", "");

        /// <summary>
        /// The text in pieces of the given length (the last may be shorter).
        /// </summary>
        public static IEnumerable<string> Chunk(this string text, int size)
        {
            for (int i = 0; i < text.Length; i += size)
                yield return text.Substring(i, Math.Min(size, text.Length - i));
        }

        /// <summary>
        /// The exceptions an aggregate holds, nested aggregates flattened.
        /// </summary>
        public static IEnumerable<Exception> Exceptions(this AggregateException exception)
            => exception.Flatten().InnerExceptions;

        /// <summary>
        /// The message of the exception and of each inner one, outermost first.
        /// </summary>
        public static List<string> Messages(this Exception exception)
        {
            var messages = new List<string>();
            for (var e = exception; e != null; e = e.InnerException)
                messages.Add(e.Message);
            return messages;
        }
    }
}
