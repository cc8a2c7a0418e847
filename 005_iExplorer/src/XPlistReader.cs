/*
 * Deserializes an XML property list into the plist classes and exposes its root dict as key/value
 * pairs. xdict.open returns null unless the root is a dict with equally long key and Items arrays.
 * The filename overload also returns null on any exception. key[i] pairs with Items[i], and the
 * enumerator, findKey and toDictionary all rely on that.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Collections;
using System.IO;

namespace iExplorer
{
    public class xdictpair {
        public String key;
        public Object item;

        public xdictpair(String key, Object item) {
            this.key = key;
            this.item = item;
        }
    }

    public class xdictEnum : IEnumerator {
        /* IEnumerator */
        private int position = -1;

        /* Custom */
        private dict _dict;
        public xdictEnum(dict list) {
            this._dict = list;
        }

        public bool MoveNext () {
            this.position++;
            return (this.position < this._dict.key.Length);
        }

        public void Reset () {
            this.position = -1;
        }

        object IEnumerator.Current {
            get {
                return this.Current;
            }
        }

        /// <summary>
        /// Builds a new pair from the current index on each read, so it is valid only after
        /// MoveNext returns true.
        /// </summary>
        public xdictpair Current {
            get {
                return new xdictpair(this._dict.key[this.position], this._dict.Items[this.position]);
            }
        }
    }

    public class xdict : IEnumerable {
        private dict _dict;

        public xdict(dict d) {
            this._dict = d;
        }

        /// <summary>
        /// The wrapped dict stays null unless the argument's runtime type is exactly dict, and
        /// toDictionary then returns null.
        /// </summary>
        public xdict(Object d) {
            if (d.GetType() == typeof(dict))
                this._dict = (dict)d;
        }

        IEnumerator IEnumerable.GetEnumerator() {
            return this.GetEnumerator();
        }

        public xdictEnum GetEnumerator() {
            return new xdictEnum(this._dict);
        }

        public static xdict open(TextReader reader) {
            XmlSerializer serializer = new XmlSerializer(typeof(plist));
            plist p = (plist)serializer.Deserialize(reader);

            if (p.Item.GetType() != typeof(dict)) {
                return null;
            }

            xdict xD = new xdict((dict)p.Item);

            if (xD._dict.key.Length != xD._dict.Items.Length)
                return null;

            return xD;
        }

        public static xdict open(String filename) {
            try {
                using (FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read)) {
                    using (TextReader reader = new StreamReader(fs, System.Text.Encoding.UTF8)) {
                        return open(reader);
                    }
                }
            } catch (Exception) {
                return null;
            }

        }

        /// <summary>
        /// Returns the first matching key's value, or null when the key is missing or the value's
        /// type isn't exactly expectedType. So typeof(pboolean) never matches a ptrue.
        /// </summary>
        public Object findKey(String key, Type expectedType) {
            for (int i = 0; i < this._dict.key.Length; i++) {
                if (this._dict.key[i] == key) {
                    Object res = this._dict.Items[i];

                    if (res.GetType() != expectedType)
                        return null;

                    return res;
                }
            }

            return null;
        }

        /// <summary>
        /// Succeeds only when a value of exactly type T was found.
        /// </summary>
        public Boolean findKey<T>(String key, out T t) {
            Object res = this.findKey(key, typeof(T));

            t = (T)res;

            return !(res == null);
        }

        public System.Collections.Generic.Dictionary<String, Object> toDictionary() {
            if (_dict == null)
                return null;

            System.Collections.Generic.Dictionary<String, Object> dic = new System.Collections.Generic.Dictionary<string, object>();
            
            // Dictionary.Add throws on a repeated key, so duplicate plist keys stop the
            // conversion.
            for (int i = 0; i < this._dict.key.Length; i++ )
                dic.Add(this._dict.key[i], this._dict.Items[i]);

            return dic;
        }
    }
}
