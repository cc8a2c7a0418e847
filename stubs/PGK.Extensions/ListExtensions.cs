// Stand-in for the PGK.Extensions library (not served here): the list helper the program calls.
using System;
using System.Collections.Generic;

namespace PGK.Extensions.Collections
{
    public static class ListExtensions
    {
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
