using System;
using System.Collections.Generic;
using System.Linq;

namespace iExplorer
{
    /// <summary>
    /// The small helpers the program calls on collections, strings and values.
    /// </summary>
    public static class Extensions
    {
        public static bool In<T>(this T value, params T[] values) => values.Contains(value);

        public static void ForEach<T>(this IEnumerable<T> items, Action<T> action)
        {
            foreach (var item in items) action(item);
        }

        /// <summary>
        /// Drops the null and empty strings, e.g. before a Join.
        /// </summary>
        public static List<string> Compact(this IEnumerable<string> items) => items.Where(x => !string.IsNullOrEmpty(x)).ToList();

        public static string Join(this IEnumerable<string> items, string separator) => string.Join(separator, items);

        /// <summary>
        /// The value under key, or the type's default when the key is missing or the dictionary null.
        /// </summary>
        public static TValue ValueOrDefault<TKey, TValue>(this IDictionary<TKey, TValue> dict, TKey key)
            => dict != null && key != null && dict.TryGetValue(key, out var value) ? value : default(TValue);

        public static string RemoveLeadingPathSeparator(this string path) => path?.TrimStart('/', '\\');

        public static string PathCombine(this string path, string other) => System.IO.Path.Combine(path, other);

        public static bool IsBetween<T>(this T value, T low, T high) where T : IComparable<T>
            => value.CompareTo(low) >= 0 && value.CompareTo(high) <= 0;

        public static string RemoveInvalidFilenameChars(this string fileName) => Utilities.MPUtilities.RemoveInvalidFilenameChars(fileName);
    }
}
