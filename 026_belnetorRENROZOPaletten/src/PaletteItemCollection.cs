using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Pallets keyed by CollectionKey (Versandeinheit:Belegjahr).
    /// </summary>
    public class PaletteItemCollection : KeyedCollection<string, PaletteItem>
    {
        protected override string GetKeyForItem(PaletteItem item)
        {
            return item.CollectionKey;
        }

        public void AddRange(IEnumerable<PaletteItem> paletten)
        {
            foreach (var palette in paletten)
                Add(palette);
        }

        /// <summary>
        /// Deep copy of every pallet.
        /// </summary>
        public PaletteItemCollection Clone()
        {
            var clone = new PaletteItemCollection();
            foreach (var palette in this)
                clone.Add(palette.Clone(true));
            return clone;
        }

        /// <summary>
        /// A pallet of a key already here is merged into that entry when mergePositionen is set, else it replaces it;
        /// a new key is added.
        /// </summary>
        public void Merge(PaletteItem palette, bool mergePositionen)
        {
            if (Contains(palette.CollectionKey))
            {
                if (mergePositionen)
                {
                    this[palette.CollectionKey].Merge(palette);
                    return;
                }
                Remove(palette.CollectionKey);
            }
            Add(palette);
        }

        public void Merge(IEnumerable<PaletteItem> paletten, bool mergePositionen)
        {
            foreach (var palette in paletten.ToList())
                Merge(palette, mergePositionen);
        }

        /// <summary>
        /// Takes the pallet of the key out and returns it (null when it is not here).
        /// </summary>
        public PaletteItem Extract(long versandeinheit, short belegjahr)
        {
            var key = PaletteItem.GetCollectionKey(versandeinheit, belegjahr);
            if (!Contains(key))
                return null;
            var palette = this[key];
            Remove(key);
            return palette;
        }

        public PaletteItem Extract(PaletteItem palette) => Extract(palette.Versandeinheit, palette.Belegjahr);

        /// <summary>
        /// Same keys, each pallet identical (order ignored).
        /// </summary>
        public bool IsIdentical(PaletteItemCollection paletten)
        {
            if (paletten == null || Count != paletten.Count)
                return false;
            return this.All(p => paletten.Contains(p.CollectionKey) && p.IsIdentical(paletten[p.CollectionKey]));
        }

        /// <summary>
        /// References with quantities of all positions (subpositions included).
        /// </summary>
        public List<PalPosReferenceItem> ToPalPosReferences()
        {
            return this.SelectMany(p => p.Positionen.ToFlatList()).Select(pos => pos.ToPalPosReference()).ToList();
        }
    }
}
