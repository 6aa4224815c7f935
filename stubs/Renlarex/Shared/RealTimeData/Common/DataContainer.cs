// Stand-in for the Renlarex host: a RealTimeData data container, named fields with values (Renlarex.Shared.RealTimeData.Common.DataContainer).
using System;
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataContainer
    {
        private readonly Dictionary<string, object> _fields = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string name]
        {
            get => _fields.TryGetValue(name, out var v) ? v : null;
            set => _fields[name] = value;
        }

        public bool ContainsField(string name) => _fields.ContainsKey(name);
        public void Fill(string name, object value) => _fields[name] = value;

        public override string ToString() => string.Join(", ", System.Linq.Enumerable.Select(_fields, f => f.Key + "=" + f.Value));
    }
}
