/*
 * Turns a keyed-archive object graph into ICoding objects. The graph is a flat list in which
 * dictionaries point to other entries by UInt64 index. Decode wraps one dictionary entry in a
 * Coder, and DecodeRoot checks that entry's archived class name against T. It then creates T and
 * calls Populate with itself, so the object reads its fields through the Decode* methods by key.
 * Nested objects and arrays recurse through Decode, each with a new Coder over the same shared
 * list.
 */
using System;
using System.Collections.Generic;

namespace iExplorer.Lib {
	internal class Coder {
		public static T Decode<T>(List<Object> objects, UInt64 rootId) where T : ICoding, new() {
			var coder = new Coder(objects, rootId);
			return coder.DecodeRoot<T>();
		}

		private List<Object> Objects { get; set; }
		private Dictionary<string, object> Root { get; set; }

		public Coder(List<Object> objects, UInt64 rootId) {
			Objects = objects;
			// With "as", Root is null when the indexed entry is not a dictionary.
			Root = Objects[(int)rootId] as Dictionary<string, object>;
		}

		public T DecodeRoot<T>() where T : ICoding, new() {
			UInt64? classRef = Root["$class"] as UInt64?;
			var archivedClass = Objects[(int)classRef.Value] as Dictionary<string, Object>;
			var name = archivedClass["$classname"] as string;
			// The check is a suffix match on the full type name. For example, T =
			// iExplorer.Lib.Foo passes for "$classname" "Foo", and also for "o".
			if (!typeof(T).FullName.EndsWith(name))
				throw new Exception("Class name in archived object does not match the type parameter.");

			var obj = new T();
			obj.Populate(this);
			return obj;
		}

		public T DecodeObject<T>(string key) where T : ICoding, new() {
			var objId = (UInt64)Root[key];
			return Decode<T>(Objects, objId);
		}

		/// <summary>
		/// Integers stored inline are unboxed here, so the boxed type must match exactly or an
		/// InvalidCastException is thrown. A real is read back as a double and converted.
		/// </summary>
		public float DecodeFloat(string key) => Convert.ToSingle(Root[key]);

		public int DecodeInt(string key) => (int)Root[key];

		/// <summary>
		/// The key holds an index into Objects, and the entry there must be a boxed int for the
		/// unboxing cast to succeed.
		/// </summary>
		public int DecodeIntFromID(string key) {
			var num = Root[key] as UInt64?;
			return (int)Objects[(int)num.Value];
		}

		public string DecodeString(string key) {
			UInt64? strRef = Root[key] as UInt64?;
			string str = (string)Objects[(int)strRef.Value];
			return str;
		}

		public List<T> DecodeArray<T>(string key) where T : ICoding, new() {
			UInt64? arrRef = Root[key] as UInt64?;
			var arr = Objects[(int)arrRef.Value] as Dictionary<string, Object>;

			UInt64? classRef = arr["$class"] as UInt64?;
			var archivedClass = Objects[(int)classRef.Value] as Dictionary<string, Object>;
			string name = archivedClass["$classname"] as string;

			if (name != "NSArray")
				throw new Exception("Class name in archived object does not match the type parameter.");

			// Each "NS.objects" element is a boxed UInt64 index, and each one is decoded as a
			// separate T root.
			var objRefs = arr["NS.objects"] as List<Object>;

			var res = new List<T>();
			foreach (var objRef in objRefs) {
				res.Add(Decode<T>(Objects, (UInt64)objRef));
			}
			return res;
		}

		public bool HasKey(string key) {
			return Root.ContainsKey(key);
		}
	}
}
