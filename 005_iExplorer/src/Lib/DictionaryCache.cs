using System.Collections.Concurrent;

namespace iExplorer
{
    /// <summary>
    /// A per-object cache of computed values, kept until Clear. Unlike ObjectCacheAdapter it keeps
    /// null values and never expires.
    /// </summary>
    public class DictionaryCache
    {
        private readonly ConcurrentDictionary<string, object> _items = new ConcurrentDictionary<string, object>();

        public bool Contains(string key) => _items.ContainsKey(key);

        public T Retrieve<T>(string key) => (T)_items[key];

        public void Store(string key, object data) => _items[key] = data;

        public void Remove(string key) => _items.TryRemove(key, out _);

        public void Clear() => _items.Clear();
    }
}
