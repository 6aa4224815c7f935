/*
 * A list of items whose SubItems form a tree. Flattern walks it depth-first, each item before its
 * children, and GetById and UsedAsRessource search that walk. Clone and SetNewKeys apply the item
 * operations to the top level, and EnumerateLevel returns the items at a given depth.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Disposition
{
    public class AutoDispoItemCollection : List<AutoDispoItem>
    {
        public int Level { get; set; }

        public AutoDispoItem GetById(Guid Id)
        {
            return Flattern().FirstOrDefault(i => i.InternalId == Id);
        }

        public IEnumerable<AutoDispoItem> Flattern()
        {
            foreach (var item in this)
            {
                yield return item;
                foreach (var subItem in item.SubItems.Flattern())
                    yield return subItem;
            }
        }

        /// <summary>
        /// True when the item has a parent, or when any item in the tree with the same article,
        /// compared case-insensitively, and the same AuspraegungID, null as 0, sits under a parent.
        /// </summary>
        public bool UsedAsRessource(AutoDispoItem dispoItem)
        {
            if (dispoItem.Parent != null)
                return true;

            return Flattern().Any(a => a.Artikelnummer.ToLower() == dispoItem.Artikelnummer.ToLower()
                                    && a.AuspraegungID.GetValueOrDefault() == dispoItem.AuspraegungID.GetValueOrDefault()
                                    && a.Parent != null);
        }

        public AutoDispoItemCollection Clone(AutoDispoItem parent)
        {
            AutoDispoItemCollection clone = new AutoDispoItemCollection();

            foreach (var item in this)
                clone.Add(item.Clone(parent));

            return clone;

        }

        internal void SetNewKeys(Guid hauptId, Guid parentId)
        {
            foreach (var item in this)
                item.SetNewKeys(hauptId, parentId);
        }

        /// <summary>
        /// Level 0 yields this list, level 1 the direct children, and so on; a negative level
        /// yields nothing.
        /// </summary>
        public IEnumerable<AutoDispoItem> EnumerateLevel(int level)
        {
            foreach (var item in this)
            {
                if (level == 0)
                    yield return item;

                if (level > 0)
                {
                    foreach (var subItem in item.SubItems.EnumerateLevel(level - 1))
                        yield return subItem;
                }
            }
        }
    }
}
