/*
 * Wraps a private MemoryCache per instance, named with a static counter. It stores objects that
 * can optionally expire after a Duration given in milliseconds.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Caching;

namespace iExplorer.Lib
{
	public class ObjectCacheAdapter
	{
		protected ObjectCache ObjectCache { get; } = new MemoryCache(($"IEObjCache-{memCacheCount++}"));
		private static int memCacheCount;

		public ObjectCacheAdapter() { }
		public bool Contains(string key) => this.ObjectCache.Contains(key);

		/// <summary>
		/// Call Contains first. For a missing key GetCacheItem returns null, so reading Value
		/// throws.
		/// </summary>
		public T Retrieve<T>(string key) => (T)this.ObjectCache.GetCacheItem(key).Value;

		public void Store(string key, object data, IDictionary<string, object> parameters = null)
		{
			if (data == null) return;
			CacheItemPolicy cacheItemPolicy = null;
			if (parameters != null && parameters.ContainsKey("Duration"))
			{
				cacheItemPolicy = new CacheItemPolicy()
				{
					AbsoluteExpiration = DateTimeOffset.Now.AddMilliseconds((int)parameters["Duration"])
				};
			}
			// Add keeps an existing entry for the same key rather than replacing it. A null policy
			// means no Duration was given.
			this.ObjectCache.Add(key, data, cacheItemPolicy);
		}
		public void Remove(string key) => ObjectCache.Remove(key);
	}
}
