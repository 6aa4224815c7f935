// Stand-in for the Renlarex host: the stock positions of a document position or booking, in order, optionally
// keyed (Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection).
using System;
using System.Collections;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerPositionCollection : IEnumerable<LagerPosition>
    {
        private readonly List<LagerPosition> _items = new List<LagerPosition>();
        private readonly List<string> _keys = new List<string>();

        public int Count => _items.Count;

        /// <summary>By position, counted from 0.</summary>
        public LagerPosition this[int index] => _items[index];
        public LagerPosition this[string key] => _items[IndexOf(key)];

        private int IndexOf(string key)
        {
            var i = _keys.FindIndex(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase));
            if (i < 0) throw new ArgumentException("No stock position with key " + key);
            return i;
        }

        public void Add(LagerPosition item) => Add(item, null);

        /// <summary>A key already in the collection is refused, as in a keyed collection.</summary>
        public void Add(LagerPosition item, string key)
        {
            if (key != null && _keys.Exists(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase)))
                throw new ArgumentException("Key already in the collection: " + key);
            _items.Add(item);
            _keys.Add(key);
        }

        public bool Contains(string key) => _keys.Exists(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase));

        public void Remove(string key)
        {
            var i = IndexOf(key);
            _items.RemoveAt(i);
            _keys.RemoveAt(i);
        }

        public void Remove(int index)
        {
            _items.RemoveAt(index);
            _keys.RemoveAt(index);
        }

        public void Clear()
        {
            _items.Clear();
            _keys.Clear();
        }

        public IEnumerator<LagerPosition> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _items.GetEnumerator();
    }
}
