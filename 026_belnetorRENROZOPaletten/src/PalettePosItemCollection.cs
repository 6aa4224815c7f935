/*
 * Holds a pallet's positions in a KeyedCollection indexed by each position's CollectionKey.
 * Positions can nest through SubPositionen. ToFlatList walks that tree recursively, and Clone
 * copies it position by position, attached to a given parent pallet. IsIdentical compares two
 * collections key by key. ForEach runs over a snapshot list, so the action may add or remove items
 * without breaking the enumeration.
 */
using belnetor.RENROZO.Paletten;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace belnetor.RENROZO.Paletten
{
    public class PalettePosItemCollection : KeyedCollection<string, PalettePosItem>
    {
        protected override string GetKeyForItem(PalettePosItem item)
        {
            return item.CollectionKey;
        }

        /// <summary>
        /// Add throws on a duplicate CollectionKey, so a duplicate in palPositionen stops the loop
        /// and the items added before it stay in the collection.
        /// </summary>
        public void AddRange(IEnumerable<PalettePosItem> palPositionen)
        {
            foreach (var p in palPositionen)
                base.Add(p);
        }

        /// <summary>
        /// Sub-positions come before their parents, and each level is complete before the next one
        /// up. For top positions A (with sub A1, which has sub A1a) and B, the result is A1a, A1,
        /// A, B.
        /// </summary>
        public List<PalettePosItem> ToFlatList()
        {
            var l = new List<PalettePosItem>();
            foreach (var palPos in this)
            {
                l.AddRange(palPos.SubPositionen.ToFlatList());
            }
            l.AddRange(this);
            return l;
        }

        /// <summary>
        /// Each position clones itself against parentPalette, and the deep flag is passed unchanged
        /// to every position.
        /// </summary>
        internal PalettePosItemCollection Clone(PaletteItem parentPalette, bool deep = false)
        {
            var clone = new PalettePosItemCollection();
            foreach (var palPos in this)
            {
                clone.Add(palPos.Clone(parentPalette, deep));
            }
            return clone;
        }

        internal PalettePosItemCollection Clone(PaletteItem parentPalette, PalettePosItem palPosItem, bool deep = false)
        {
            var clone = new PalettePosItemCollection();
            foreach (var palPos in this)
            {
                clone.Add(palPos.Clone(parentPalette, deep));
            }
            return clone;
        }


        /// <summary>
        /// Because keys are unique in both collections and the counts must match, checking each key
        /// of this collection in the other one also proves that the other has no extra keys. Each
        /// pair is then compared by PalettePosItem.IsIdentical.
        /// </summary>
        public bool IsIdentical(PalettePosItemCollection positionen)
        {
            if (Count != positionen.Count)
                return false;

            foreach (var pos in this)
            {
                if (!positionen.Contains(pos.CollectionKey))
                    return false;

                if (!pos.IsIdentical(positionen[pos.CollectionKey]))
                    return false;
            }

            return true;
        }

        // the form of 097
        public void ForEach(System.Action<PalettePosItem> action) { foreach (var item in this.ToList()) action(item); }
    }
}
