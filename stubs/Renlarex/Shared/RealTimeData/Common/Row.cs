// Stand-in for the Renlarex host: one row of a RealTimeData row set (Renlarex.Shared.RealTimeData.Common): named values.
using System;
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class Row
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string name]
        {
            get => _values.TryGetValue(name, out var v) ? v : null;
            set => _values[name] = value;
        }

        public IEnumerable<KeyValuePair<string, object>> Values => _values;
        /// <summary>The column names of the row set the row belongs to.</summary>
        public List<string> Columns { get; set; } = new List<string>();

        public void Fill(string name, object value) => _values[name] = value;

        /// <summary>The value converted to T (default of T for a missing or empty value).</summary>
        public T GetValue<T>(string name)
        {
            var v = this[name];
            if (v == null || v is DBNull) return default(T);
            if (v is T t) return t;
            var type = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
            return (T)Convert.ChangeType(v, type, System.Globalization.CultureInfo.InvariantCulture);
        }

        public override string ToString() => string.Join(", ", System.Linq.Enumerable.Select(_values, kv => kv.Key + "=" + kv.Value));
    }
}
