// Stand-in for the Renlarex host: a list of data containers (a child table of a RealTimeData container).
using System.Collections.Generic;

namespace Renlarex.Core.Data
{
    public class DataContainerSet : List<DataContainer>
    {
        // the labels' RealTimeData (063): a container added to the set, the set taken as read
        public void Fill(DataContainer container) => Add(container);
        public void AcceptChanges() => ForEach(c => c.AcceptChanges());
    }

    /// <summary>A child table of typed containers.</summary>
    public class DataContainerSet<T> : List<T> where T : DataContainer
    {
        /// <summary>Removes the containers that match (063).</summary>
        public int Remove(System.Predicate<T> match) => RemoveAll(match);

        /// <summary>The container of that key (case-insensitive), null when there is none (077 reads its macro parameters so).</summary>
        public T TryGetItem(string key) => Find(c => string.Equals(c.KeyValue, key, System.StringComparison.OrdinalIgnoreCase));

        /// <summary>The same containers as an untyped set (069 stores its typed child set as one).</summary>
        public static implicit operator DataContainerSet(DataContainerSet<T> set)
        {
            if (set == null) return null;
            var r = new DataContainerSet();
            r.AddRange(set);
            return r;
        }

        /// <summary>The same containers as a typed set; a container not of type T fails the cast (063).</summary>
        public static explicit operator DataContainerSet<T>(DataContainerSet set)
        {
            if (set == null) return null;
            var r = new DataContainerSet<T>();
            r.AddRange(System.Linq.Enumerable.Cast<T>(set));
            return r;
        }
    }
}
