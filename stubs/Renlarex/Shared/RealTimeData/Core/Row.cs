// Stand-in for the Renlarex host: one row of a RealTimeData row set (Renlarex.Shared.RealTimeData.Core): named values.
using System;
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Core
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

        public void Fill(string name, object value) => _values[name] = value;

        public override string ToString() => string.Join(", ", System.Linq.Enumerable.Select(_values, kv => kv.Key + "=" + kv.Value));
    }
}
