using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using Humanizer;

namespace iExplorer
{
    /// <summary>
    /// The small helpers the program calls on collections, strings and values (some files import
    /// it with "using static iExplorer.Ext").
    /// </summary>
    public static class Ext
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

        public static string Join<T>(this IEnumerable<T> items, string separator) => string.Join(separator, items);

        /// <summary>
        /// The value under key, or the type's default when the key is missing or the dictionary null.
        /// </summary>
        public static TValue ValueOrDefault<TKey, TValue>(this IDictionary<TKey, TValue> dict, TKey key)
            => dict != null && key != null && dict.TryGetValue(key, out var value) ? value : default(TValue);

        /// <summary>
        /// Removes the item at index and returns it; null (default) when the list is shorter.
        /// </summary>
        public static T PopAt<T>(this List<T> list, int index)
        {
            if (index >= list.Count) return default(T);
            var item = list[index];
            list.RemoveAt(index);
            return item;
        }

        public static T Ref<T>(this WeakReference<T> reference) where T : class
            => reference != null && reference.TryGetTarget(out var target) ? target : null;

        public static string RemoveLeadingPathSeparator(this string path) => path?.TrimStart('/', '\\');

        public static string PathCombine(this string path, string other) => Path.Combine(path, other);

        /// <summary>
        /// Joins two parts of a device path (or URL) with one slash.
        /// </summary>
        public static string UriCombine(this string path, string other) => path.TrimEnd('/') + "/" + other.TrimStart('/');

        public static string UriCombine(this string path, params string[] others) => others.Aggregate(path, UriCombine);

        public static string DirectoryPath(this string path) => Path.GetDirectoryName(path);

        /// <summary>The text without any occurrence of value.</summary>
        public static string Remove(this string text, string value) => text.Replace(value, "");

        /// <summary>The items that are not null.</summary>
        public static List<T> Compact<T>(this IEnumerable<T> items) where T : class => items.Where(x => x != null).ToList();

        /// <summary>The list after removing item (the same list, for chaining).</summary>
        public static List<T> RemoveObject<T>(this List<T> list, T item)
        {
            list.Remove(item);
            return list;
        }

        /// <summary>The messages of the exceptions inside, innermost causes flattened.</summary>
        public static List<string> Messages(this AggregateException exception) => exception.Flatten().InnerExceptions.Select(x => x.Message).ToList();

        /// <summary>A copy of the list without the item at index.</summary>
        public static List<T> RemoveIndex<T>(this List<T> list, int index)
        {
            var copy = new List<T>(list);
            copy.RemoveAt(index);
            return copy;
        }

        /// <summary>The items in reverse order, as a new list.</summary>
        public static List<T> Reversed<T>(this IEnumerable<T> items) => items.Reverse().ToList();

        public static bool FileOrDirectoryExists(this string path) => File.Exists(path) || Directory.Exists(path);

        public static bool IsBetween<T>(this T value, T low, T high) where T : IComparable<T>
            => value.CompareTo(low) >= 0 && value.CompareTo(high) <= 0;

        /// <summary>
        /// The last length characters (the whole string when it is shorter).
        /// </summary>
        /// <summary>
        /// A duration as clock time: "0:35", "12:04", "1:02:03".
        /// </summary>
        public static string Prettify(this TimeSpan duration)
            => duration.TotalHours >= 1 ? ((int)duration.TotalHours) + duration.ToString(@"\:mm\:ss") : ((int)duration.TotalMinutes) + duration.ToString(@"\:ss");

        /// <summary>
        /// A phone number written the way this computer's region writes it (national form for a
        /// number of the region, international form for another); anything that is no phone number
        /// (an e-mail address) is returned as it is.
        /// </summary>
        public static string PrettifyPhoneNumber(this string number, PhoneNumberFormatPreference preference = PhoneNumberFormatPreference.DEFAULT)
        {
            if (string.IsNullOrWhiteSpace(number) || number.Contains("@")) return number;
            var util = PhoneNumbers.PhoneNumberUtil.GetInstance();
            try
            {
                string region = System.Globalization.RegionInfo.CurrentRegion.TwoLetterISORegionName;
                var parsed = util.Parse(number, region);
                if (!util.IsValidNumber(parsed)) return number;
                return util.Format(parsed, util.GetRegionCodeForNumber(parsed) == region ? PhoneNumbers.PhoneNumberFormat.NATIONAL : PhoneNumbers.PhoneNumberFormat.INTERNATIONAL);
            }
            catch (PhoneNumbers.NumberParseException)
            {
                return number;
            }
            catch (ArgumentException)
            {
                return number;
            }
        }

        /// <summary>
        /// The text cut to length characters, its end marked with "…" (Humanizer's Truncate).
        /// </summary>
        public static string TruncateWithEllipsis(this string value, int length) => value?.Truncate(length);

        public static string Right(this string value, int length) => value.Length <= length ? value : value.Substring(value.Length - length);

        /// <summary>
        /// The date the text gives in exactly this format, or null when it does not.
        /// </summary>
        public static DateTime? ToDate(this string text, string format)
            => DateTime.TryParseExact(text, format, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var date) ? date : (DateTime?)null;

        public static string IncrementFilePathIfNeeded(string path) => Utilities.MPUtilities.IncrementFilePathIfNeeded(path);

        public static string RemoveInvalidFilenameChars(this string fileName) => Utilities.MPUtilities.RemoveInvalidFilenameChars(fileName);

        public static string SanitizeFilename(this string fileName) => Utilities.MPUtilities.RemoveInvalidFilenameChars(fileName);

        /// <summary>
        /// "3 items", "1 item"; with no count (or zero) the bare word in the plural: "items".
        /// </summary>
        public static string ToQuantityNumericOrNone(this string word, int? count)
            => (count ?? 0) == 0 ? word.Pluralize(false) : word.ToQuantity(count.Value);

        /// <summary>
        /// The column's value converted to the property type it is read into; null for NULL.
        /// </summary>
        public static object ValueForColumn(this SQLiteDataReader reader, int index, Type type)
        {
            // A date column holds seconds since 2001 (declared TIMESTAMP, which the reader can't take as a date),
            // read as a local time, as the other readers' dates are (moment days and years follow it).
            if ((Nullable.GetUnderlyingType(type) ?? type) == typeof(DateTime))
                return reader.IsDBNull(index) ? null : (object)Utilities.MPUtilities.ConvertSecondsFrom2001ToDateTime(reader.GetDouble(index)).ToLocalTime();
            var value = reader.GetValue(index);
            if (value == null || value is DBNull) return null;
            var target = Nullable.GetUnderlyingType(type) ?? type;
            return target.IsInstanceOfType(value) ? value : Convert.ChangeType(value, target);
        }
    }

    /// <summary>
    /// An error whose message is meant for the user, shown as is by the views.
    /// </summary>
    public class IEException : Exception
    {
        public IEException(string message) : base(message) { }

        public IEException(string message, Exception innerException) : base(message, innerException) { }
    }
}
