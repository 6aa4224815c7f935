// Stand-in for the Renlarex host: the typed parameter bag (ParameterBag) the host hands around.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Renlarex.OfficeLine.Shared
{
    public class ParameterBag
    {
        private readonly Dictionary<string, TypeCode> _types = new Dictionary<string, TypeCode>(StringComparer.OrdinalIgnoreCase);

        public ParameterBag()
        {
            ObjectValues = new TypedValues<object>(this, TypeCode.Object);
            ShortValues = new TypedValues<short>(this, TypeCode.Int16);
            IntegerValues = new TypedValues<int>(this, TypeCode.Int32);
            DecimalValues = new TypedValues<decimal>(this, TypeCode.Decimal);
            StringValues = new TypedValues<string>(this, TypeCode.String);
            BooleanValues = new TypedValues<bool>(this, TypeCode.Boolean);
            DateValues = new TypedValues<DateTime>(this, TypeCode.DateTime);
        }

        public TypedValues<object> ObjectValues { get; }
        public TypedValues<short> ShortValues { get; }
        public TypedValues<int> IntegerValues { get; }
        public TypedValues<decimal> DecimalValues { get; }
        public TypedValues<string> StringValues { get; }
        public TypedValues<bool> BooleanValues { get; }
        public TypedValues<DateTime> DateValues { get; }

        public IEnumerable<string> Keys => _types.Keys.ToList();
        /// <summary>The rows of a list the bag belongs to and the current row (102).</summary>
        public System.Data.DataTable Table { get; } = new System.Data.DataTable();
        public int Position { get; set; }
        public bool Empty() => _types.Count == 0;
        public bool ExistParameter(string key) => _types.ContainsKey(key);
        public TypeCode GetParameterType(string key) => _types[key];

        public void Clear()
        {
            foreach (var k in Keys) RemoveParameter(k);
        }

        public void RemoveParameter(string key)
        {
            if (!_types.TryGetValue(key, out var t)) return;
            _types.Remove(key);
            foreach (var v in new ITyped[] { ObjectValues, ShortValues, IntegerValues, DecimalValues, StringValues, BooleanValues, DateValues })
                v.Remove(key);
        }

        internal interface ITyped { void Remove(string key); }

        public class TypedValues<T> : ParameterBagValueCollection<T>, ITyped
        {
            private readonly ParameterBag _bag;
            private readonly TypeCode _code;
            private readonly Dictionary<string, T> _values = new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);

            internal TypedValues(ParameterBag bag, TypeCode code)
            {
                _bag = bag;
                _code = code;
            }

            /// <summary>A parameter the bag does not hold gives the type's empty value (0, null): the callers read a line's
            /// marks (IsSelected) unchecked and compare them with 0.</summary>
            public override T this[string key]
            {
                get => _values.TryGetValue(key, out var v) ? v : default(T);
                set
                {
                    _values[key] = value;
                    _bag._types[key] = _code;
                }
            }

            public bool ContainsKey(string key) => _values.ContainsKey(key);
            public void Add(string key, T value) => this[key] = value;
            void ITyped.Remove(string key) => _values.Remove(key);
        }
    }
}
