// Stand-in for the Renlarex host: the RealTimeData data container (Renlarex.Core.Data): named field values, named
// children (container sets or other objects), the key and uuid of the record and its state.
using System;
using System.Collections.Generic;

namespace Renlarex.Core.Data
{
    public class DataContainer : IDataContainerElement
    {
        public DataContainer() { }

        /// <summary>A container with the fields, key and uuid of the element.</summary>
        public DataContainer(IDataContainerElement element)
        {
            if (element == null) return;
            foreach (var f in element.FieldEntries) _fields[f.Key] = f.Value;
            KeyValue = element.KeyValue;
            UuidValue = element.UuidValue;
        }

        private readonly Dictionary<string, object> _fields = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, object> _children = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string name]
        {
            get => _fields.TryGetValue(name, out var v) ? v : null;
            set => _fields[name] = value;
        }

        public IEnumerable<KeyValuePair<string, object>> FieldEntries => _fields;
        public string KeyValue { get; set; }
        public string UuidValue { get; set; }
        public string VersionStamp { get; set; }
        public DateTime? LastUpdated { get; set; }
        public DataContainerState State { get; set; }
        /// <summary>Whether the container records changes of its fields (copied with the container by 063).</summary>
        public bool ChangeTrackingMode { get; set; }

        public bool ContainsField(string name) => _fields.ContainsKey(name);
        /// <summary>The names of the container's fields.</summary>
        public IEnumerable<string> FieldNames => _fields.Keys;

        /// <summary>The field value as <typeparamref name="T"/>; default when the field is missing or null (booleans: nonzero is true).</summary>
        public T GetValue<T>(string name)
        {
            if (!_fields.TryGetValue(name, out var v) || v == null || v is DBNull) return default(T);
            if (v is T t) return t;
            var type = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
            if (type == typeof(bool)) return (T)(object)Renlarex.Core.Tools.ConversionHelper.ToBoolean(v);
            return (T)Convert.ChangeType(v, type, System.Globalization.CultureInfo.InvariantCulture);
        }
        /// <summary>The field value converted to the type; null when the field is missing or null (077's capture screen).</summary>
        public object GetValue(string name, Type type)
        {
            if (!_fields.TryGetValue(name, out var v) || v == null || v is DBNull) return null;
            return type.IsInstanceOfType(v) ? v : Convert.ChangeType(v, Nullable.GetUnderlyingType(type) ?? type, System.Globalization.CultureInfo.InvariantCulture);
        }
        // the typed reads of the conditions' RealTimeData (069)
        public short GetInt16(string name) => GetValue<short>(name);
        public int GetInt32(string name) => GetValue<int>(name);
        /// <summary>The hidden, disabled and read-only fields and tags the answer carries to the client (069).</summary>
        private Renlarex.Shared.SData.Syndication.RepresentationInformation _representation;
        public Renlarex.Shared.SData.Syndication.RepresentationInformation GetRepresentationInformation() => _representation;
        public void SetRepresentationInformation(Renlarex.Shared.SData.Syndication.RepresentationInformation info) => _representation = info;
        public bool TryGetValue(string name, out object value) => _fields.TryGetValue(name, out value);
        public void Fill(string name, object value) => _fields[name] = value;
        // the typed fill and the child fill of the labels' RealTimeData (063)
        public void Fill<T>(string name, object value) => _fields[name] = value == null || value is T ? value
            : typeof(T) == typeof(string) ? Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
            : Convert.ChangeType(value, Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T), System.Globalization.CultureInfo.InvariantCulture);
        public void FillChild(string name, DataContainerSet child) => _children[name] = child;
        /// <summary>The container as read: an added or changed container becomes an existing one.</summary>
        public void AcceptChanges() { if (State == DataContainerState.New || State == DataContainerState.Update) State = DataContainerState.Existing; }

        public bool ContainsChild(string name) => _children.ContainsKey(name);
        public IEnumerable<KeyValuePair<string, object>> ChildEntries => _children;
        public object GetChild(string name) => _children.TryGetValue(name, out var c) ? c : null;
        public T GetChild<T>(string name) where T : class => GetChild(name) as T;
        public void SetChild(object child, string name) => _children[name] = child;
        public void SetChild<T>(T child, string name) => _children[name] = child;
        public void SetChild(string name, DataContainerSet child) => _children[name] = child;
        public void RemoveChild(string name) => _children.Remove(name);
    }
}
