using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace iExplorer.PlistCS
{
    /// <summary>
    /// Reads a property list (XML or binary) into plain values: a dict becomes
    /// Dictionary&lt;string, object&gt;, an array List&lt;object&gt;, then string, int or long, double,
    /// bool, DateTime (UTC) and byte[]; an integer is an int when it fits, else a long, and a
    /// keyed archive's UID a ulong. Built on the tree's own readers: BinaryPlist turns a binary
    /// plist into XML, and the plist.xsd classes (plist, dict, array) deserialize the XML.
    /// </summary>
    public static class Plist
    {
        public static object readPlist(string path) => readPlist(File.ReadAllBytes(path));

        public static object readPlist(Stream stream)
        {
            using (var ms = new MemoryStream())
            {
                stream.CopyTo(ms);
                return readPlist(ms.ToArray());
            }
        }

        public static object readPlist(byte[] data)
        {
            if (data.Length >= 6 && Encoding.ASCII.GetString(data, 0, 6) == "bplist")
                BinaryPlist.bplist2xml(data, data.Length, out data, false);

            plist root;
            // The DOCTYPE's DTD is not fetched.
            var settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null };
            using (var reader = XmlReader.Create(new MemoryStream(data), settings))
                root = (plist)new XmlSerializer(typeof(plist)).Deserialize(reader);

            return Convert(root.Item, root.ItemElementName.ToString());
        }

        static object Convert(object item, string elementName)
        {
            switch (item)
            {
                case dict d:
                    var rtn = new Dictionary<string, object>();
                    for (var i = 0; i < (d.key?.Length ?? 0); i++)
                        rtn[d.key[i]] = Convert(d.Items[i], d.ItemsElementName[i].ToString());
                    // BinaryPlist writes a keyed archive's UID as a dict with the one key CF$UID;
                    // it is read as the ulong index it stands for.
                    if (rtn.Count == 1 && rtn.ValueOrDefault("CF$UID") is IConvertible uid && !(uid is string))
                        return (ulong)uid.ToInt64(null);
                    return rtn;
                case array a:
                    var list = new List<object>();
                    for (var i = 0; i < (a.Items?.Length ?? 0); i++)
                        list.Add(Convert(a.Items[i], a.ItemsElementName[i].ToString()));
                    return list;
                case real r:
                    return double.Parse(string.Concat(r.Text ?? new string[0]).Trim(), CultureInfo.InvariantCulture);
                case pboolean b:
                    return b.Value;
            }

            var text = item as string;
            switch (elementName)
            {
                case "integer":
                    // BinaryPlist prints an 8-byte integer unsigned; read back, it is the signed
                    // value the plist holds (-1 rather than 18446744073709551615).
                    var value = long.TryParse(text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out var signed)
                        ? signed : unchecked((long)ulong.Parse(text.Trim(), CultureInfo.InvariantCulture));
                    return value >= int.MinValue && value <= int.MaxValue ? (object)(int)value : value;
                case "true":
                    return true;
                case "false":
                    return false;
                case "data":
                    return System.Convert.FromBase64String(string.Concat((text ?? "").Split((char[])null, StringSplitOptions.RemoveEmptyEntries)));
                case "date":
                    return DateTime.Parse(text.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
                default:
                    return text ?? "";
            }
        }
    }
}
