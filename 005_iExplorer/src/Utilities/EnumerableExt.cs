using System.Collections.Generic;
using System.Linq;

namespace iExplorer.Utilities
{
    public static class EnumerableExt
    {
        /// <summary>
        /// Splits into consecutive chunks of size items, e.g. 5 items with size 2 give 2, 2 and 1;
        /// empty input yields nothing.
        /// </summary>
        /// <summary>The items without repeats, in first-seen order.</summary>
        public static IEnumerable<T> Uniq<T>(this IEnumerable<T> enumerable) => enumerable.Distinct();

        public static IEnumerable<IEnumerable<T>> Partition<T>(this IEnumerable<T> enumerable, int size)
        {
            int i = 0;
            var e = enumerable.GetEnumerator();
            var list = new List<T>();
            while (e.MoveNext())
            {
                i++;
                list.Add(e.Current);
                // With size zero or negative this never matches, so all items come back as one
                // chunk.
                if (i == size)
                {
                    yield return list;
                    // A fresh list per chunk, so a chunk already handed out is never changed
                    // afterwards.
                    list = new List<T>();
                    i = 0;
                }
            }

            if (list.Any())
            {
                yield return list;
            }
        }
    }
}
