// Stand-in for the Renlarex host: the positions of a document (Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegPositionCollection : List<BelegPosition>
    {
        public BelegPositionCollection() { }
        public BelegPositionCollection(Beleg parent) { Parent = parent; }

        public Beleg Parent { get; }
        public BelegPosition ItemByIndex(int index) => this[index];
        /// <summary>Adds the position keeping its handle.</summary>
        public void AddWithoutNewHandle(BelegPosition position) => Add(position);
        /// <summary>Inserts the position at <paramref name="index"/> keeping its handle (at the end when the index is past it).</summary>
        public void InsertWithoutNewHandle(BelegPosition position, int index, bool vorher) => Insert(System.Math.Min(System.Math.Max(index, 0), Count), position);
        public void Remove(int index) => RemoveAt(index);
        /// <summary>Adds the position and returns it.</summary>
        public new BelegPosition Add(BelegPosition position) { base.Add(position); return position; }

        /// <summary>Positions removed from the document; a saved position removed here is deleted on save.</summary>
        public List<BelegPosition> DeleteCollection { get; } = new List<BelegPosition>();

        public void RemoveAndAddToDeleteCollection(string collectionKey)
        {
            var pos = Find(p => p.CollectionKey == collectionKey);
            if (pos == null) return;
            Remove(pos);
            DeleteCollection.Add(pos);
        }
            /// <summary>Inserts at <paramref name="index"/> (-1: at the end), 101.</summary>
        public BelegPosition Insert(BelegPosition position, int index, bool vorher) { InsertWithoutNewHandle(position, index < 0 ? Count : index, vorher); return position; }
}
}
