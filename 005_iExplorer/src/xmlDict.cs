using System.Collections.Generic;
using System.Collections;

namespace iExplorer
{
    /// <summary>
    /// Class to represent a plist dictionary pair.
    /// </summary>
    public class xdictpair
    {
        public string key;
        public object item;
        public xdictpair(string key, object item)
        {
            this.key = key;
            this.item = item;
        }
    }

    /// <summary>
    /// Enumerator over a plist dictionary, so that it can be used in a for each statement.
    /// </summary>
    public class xdictEnum : IEnumerator
    {
        private dict _dict;

        int position = -1;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="list"></param>
        public xdictEnum(dict list)
        {
            _dict = list;
        }

        /// <summary>
        /// Enumerator fucntions Begin.
        /// </summary>
        /// <returns></returns>
        public bool MoveNext()
        {
            position++;
            // Starts at -1, so the first call moves to index 0; it returns false once every key
            // has been visited.
            return (position < _dict.key.Length);
        }

        /// <summary>
        /// Enumerator fucntions Reset.
        /// </summary>
        /// <returns></returns>
        public void Reset()
        {
            position = -1;
        }

        /// <summary>
        /// Enumerator fucntions Current.
        /// </summary>
        object IEnumerator.Current
        {
            get
            {
                return Current;
            }
        }
        public xdictpair Current
        {
            get
            {
                // A new pair is built on each read from the key and item at the same index; Items
                // needs an entry for every key, and reading before MoveNext or past the end
                // throws.
                return new xdictpair(_dict.key[position], _dict.Items[position]);
            }
        }
    }
}
