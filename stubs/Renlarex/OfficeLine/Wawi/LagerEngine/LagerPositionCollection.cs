// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection: the bins of a
// booking or feedback (an optional key as in the host's keyed collection: Add(item, key), Contains/Remove/Item by key).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerPositionCollection : List<LagerPosition>
    {
        private readonly Dictionary<string, LagerPosition> _keys = new Dictionary<string, LagerPosition>(StringComparer.OrdinalIgnoreCase);

        /// <summary>A key already in the collection is refused, as in a keyed collection.</summary>
        public void Add(LagerPosition item, string key)
        {
            if (key != null)
            {
                if (Contains(key)) throw new ArgumentException("Key already in the collection: " + key);
                _keys[key] = item;
            }
            Add(item);
        }

        public bool Contains(string key) => ByKey(key) != null;

        public LagerPosition this[string key] => ByKey(key) ?? throw new ArgumentException("No stock position with key " + key);

        /// <summary>The line added under the key, else (a line added without key) the line whose Kurzbezeichnung is the key (095 PpsRmManager).</summary>
        private LagerPosition ByKey(string key) => key == null ? null
            : _keys.TryGetValue(key, out var item) && Contains(item) ? item : Find(l => string.Equals(l.Kurzbezeichnung, key, StringComparison.OrdinalIgnoreCase));

        public void Remove(string key)
        {
            var item = this[key];
            _keys.Remove(key);
            Remove(item);
        }

        /// <summary>Removes every line the predicate matches.</summary>
        public void Remove(System.Predicate<LagerPosition> match) => RemoveAll(match);
    }
}
