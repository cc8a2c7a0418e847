// Stand-in for the PGK.Extensions library (not served here): the list helpers the program calls.
using System;
using System.Collections.Generic;

namespace PGK.Extensions.Collections
{
    public static class ListExtensions
    {
        /// <summary>
        /// The items of a list, each as T, in a new list.
        /// </summary>
        public static List<T> Cast<T>(this System.Collections.IList source)
        {
            var list = new List<T>();
            foreach (var item in source) list.Add((T)item);
            return list;
        }

        /// <summary>
        /// The index of the first item that matches, or -1.
        /// </summary>
        public static int IndexOf<T>(this IList<T> list, Func<T, bool> comparison)
        {
            for (var i = 0; i < list.Count; i++)
                if (comparison(list[i])) return i;
            return -1;
        }
    }
}
