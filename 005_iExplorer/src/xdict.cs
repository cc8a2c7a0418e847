/*
 * Wraps the top-level dictionary of an XML property list, deserialized with XmlSerializer into the
 * plist and dict types, where key[i] names the value in Items[i]. open returns null unless the
 * root item is a dict whose key and item arrays have equal length, and the filename overload also
 * turns any read or parse exception into null. Lookups scan the keys in order, and enumeration
 * hands the same dict to xdictEnum.
 */
using System;
using System.Xml.Serialization;
using System.IO;
using System.Collections;
using System.Collections.Generic;

namespace iExplorer
{
    #region plist_READER

    ///very partial plist read capabilities:
    /// - only reads a top level dictionary; key count must match item count
    ///usage: xdict d = xdict.open( filename );

    public class xdict : IEnumerable
    {
        //dict is the dict mixed key/item objects from plist.xsd deserializer
        private dict _dict;

        public xdict(dict d)
        {
            _dict = d;
        }

        /// <summary>
        /// When the argument is not exactly a dict, _dict stays null, and toDictionary then returns
        /// null.
        /// </summary>
        public xdict(object d)
        {
            if (d.GetType() == typeof(dict))
                _dict = (dict)d;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
        public xdictEnum GetEnumerator()
        {
            return new xdictEnum(_dict);
        }

        public static xdict open(TextReader reader)
        {
            XmlSerializer s = new XmlSerializer(typeof(plist));
            plist p = (plist)s.Deserialize(reader);
            if (p.Item.GetType() != typeof(dict))
                return null;
            xdict d = new xdict((dict)p.Item);
            if (d._dict.key.Length != d._dict.Items.Length)
                return null;
            return d;

        }
        public static xdict open(String filename)
        {
            try
            {
                // The file is read as UTF-8; a missing file or malformed XML yields null, the same
                // as a wrong shape.
                using (FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read))
                    using (TextReader r = new StreamReader(fs, System.Text.Encoding.UTF8))
                        return open(r);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// The first key equal to the argument wins. The value's runtime type must equal
        /// expectedType exactly, so a base type such as object never matches, and a type mismatch
        /// gives null just as a missing key does.
        /// </summary>
        public object findKey(String key, Type expectedType)
        {
            for (int i = 0; i < _dict.key.Length; ++i)
                if (_dict.key[i] == key)
                {
                    Object o = _dict.Items[i];
                    if (o.GetType() != expectedType)
                        return null;
                    return o;
                }
            return null;
        }

        public bool findKey<T>(String key, out T t)
        {
            object o = findKey(key, typeof(T));
            // On a miss o is null, so t gets null for a reference type; the return value, not t,
            // tells whether the key was found.
            t = (T)o;

            return o != null;
        }

        public Dictionary<String, Object> toDictionary()
        {
            if (_dict == null)
                return null;

            Dictionary<String, Object> d = new Dictionary<string, object>();

            // Dictionary.Add throws on a repeated key, whereas findKey just returns the first
            // occurrence.
            for (int i = 0; i < _dict.key.Length; i++)
                d.Add(_dict.key[i], _dict.Items[i]);

            return d;
        }
    }

    #endregion
}
