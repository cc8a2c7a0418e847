// Stand-in for FastSpring's embedded store model (the store's parameters and the order it sends
// back), a billing service that can't be had here. The store address is a parameter that points at
// this machine (StoreParameters.StoreBaseUrl), never at the billing service.
using System;
using System.Collections.Generic;
using System.Linq;

namespace FsprgEmbeddedStore.Model
{
    public enum OrderProcessType
    {
        Detail,
        Instant
    }

    public enum Mode
    {
        Active,
        Test
    }

    public class StoreParameters
    {
        /// <summary>Where the store pages are asked for; a listener on this machine.</summary>
        public static string StoreBaseUrl { get; set; } = "http://127.0.0.1:8080/store";

        public string StoreId { get; set; }
        public string ProductId { get; set; }
        public OrderProcessType OrderProcessType { get; set; }
        public Mode Mode { get; set; }
        public string Language { get; set; }

        /// <summary>The store page for these parameters.</summary>
        public Uri ToURL
        {
            get
            {
                var query = new List<string>
                {
                    "store=" + Uri.EscapeDataString(StoreId ?? ""),
                    "product=" + Uri.EscapeDataString(ProductId ?? ""),
                    "mode=" + Mode.ToString().ToLowerInvariant(),
                    "process=" + OrderProcessType.ToString().ToLowerInvariant()
                };
                if (!string.IsNullOrEmpty(Language)) query.Add("language=" + Uri.EscapeDataString(Language));
                return new Uri(StoreBaseUrl.TrimEnd('/') + "/?" + string.Join("&", query));
            }
        }
    }

    /// <summary>A dictionary read from a property list: nested dictionaries and strings.</summary>
    public class PlistDict
    {
        private readonly IDictionary<string, object> _values;

        public PlistDict(IDictionary<string, object> values)
        {
            _values = values ?? new Dictionary<string, object>();
        }

        /// <summary>The dictionary under key, or null where there is none.</summary>
        public PlistDict GetDict(string key)
        {
            if (!_values.TryGetValue(key, out var value)) return null;
            return value as PlistDict ?? (value is IDictionary<string, object> dict ? new PlistDict(dict) : null);
        }

        /// <summary>The string under key, or defaultValue where there is none.</summary>
        public string GetString(string key, string defaultValue)
        {
            return _values.TryGetValue(key, out var value) && value is string text ? text : defaultValue;
        }
    }

    public class OrderItem
    {
        public OrderItem(PlistDict raw)
        {
            Raw = raw;
        }

        /// <summary>The item as the store sent it (its fulfillment among others).</summary>
        public PlistDict Raw { get; }
    }

    public class Order
    {
        public Order(IEnumerable<OrderItem> orderItems)
        {
            OrderItems = orderItems.ToList();
        }

        public IList<OrderItem> OrderItems { get; }
        public OrderItem FirstOrderItem => OrderItems.FirstOrDefault();
    }
}
