/*
 * Reads a binary plist, rejects it unless "$archiver" equals "NSKeyedArchiver", then passes the
 * "$objects" list and the "$top" root index to Coder.Decode.
 */
using System;
using System.Collections.Generic;

namespace iExplorer.Lib {
	internal class KeyedUnarchiver {
		public static T UnarchiveObject<T>(byte[] data) where T : ICoding, new() {
			var dict = PlistCS.Plist.readPlist(data) as Dictionary<string, Object>;
			if (dict == null || !dict.ContainsKey("$archiver") || (dict["$archiver"] as string) != "NSKeyedArchiver") {
				throw new Exception("Could not unarchive object");
			}
			var top = dict["$top"] as Dictionary<string, Object>;
			return Coder.Decode<T>(dict["$objects"] as List<Object>, (ulong)top["root"]);
		}
	}
}
