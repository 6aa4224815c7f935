// Stand-in for the Renlarex host: the column values of an entity item (EntityItem.Container) by column name; a value set
// here is also set on the item (Renlarex.OfficeLine.Data.Entities.EntityContainer).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities
{
    public class EntityContainer : Dictionary<string, object>, System.ComponentModel.IChangeTracking
    {
        private readonly EntityItem _owner;

        public EntityContainer(EntityItem owner) : base(StringComparer.OrdinalIgnoreCase) { _owner = owner; }

        public new object this[string name]
        {
            get => TryGetValue(name, out var v) ? v : null;
            set
            {
                base[name] = value;
                _owner?.SetColumn(name, value);
            }
        }

        public bool ContainsField(string name) => ContainsKey(name);

        /// <summary>Whether the item was changed (IChangeTracking).</summary>
        public bool IsChanged => _owner != null && _owner.IsDirty();
        public void AcceptChanges() { if (_owner != null) _owner.State = EntityDataState.Unchanged; }

        /// <summary>Sets a column the container does not hold yet.</summary>
        public void Fill(string name, object value) => this[name] = value;

        /// <summary>A copy of the values, given to another item through its Container.</summary>
        public EntityContainer Clone()
        {
            var copy = new EntityContainer(null);
            foreach (var kv in this) copy.Add(kv.Key, kv.Value);
            return copy;
        }
    }
}
