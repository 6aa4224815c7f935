using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Load carriers of a pallet keyed by CollectionKey (Ladungstraeger:Typ).
    /// </summary>
    public class LadungstraegerCollection : KeyedCollection<string, LadungstraegerItem>
    {
        protected override string GetKeyForItem(LadungstraegerItem item)
        {
            return item.CollectionKey;
        }

        public void AddRange(IEnumerable<LadungstraegerItem> items)
        {
            foreach (var item in items)
                Add(item);
        }

        /// <summary>
        /// Puts the load carrier in; one of the same carrier and type is replaced.
        /// </summary>
        public void Merge(LadungstraegerItem item)
        {
            if (Contains(item.CollectionKey))
                Remove(item.CollectionKey);
            Add(item);
        }

        public LadungstraegerCollection Clone()
        {
            var clone = new LadungstraegerCollection();
            foreach (var item in this)
                clone.Add(item.Clone());
            return clone;
        }
    }
}
