// Stand-in for the Renlarex host: ForEach on any sequence (Renlarex.Core.Data), as List<T>.ForEach; Remove of the matching items.
using System;
using System.Collections.Generic;

namespace Renlarex.Core.Data
{
    public static class CollectionExtensions
    {
        public static void ForEach<T>(this IEnumerable<T> items, Action<T> action)
        {
            foreach (var item in items) action(item);
        }

        /// <summary>Removes every item that matches (089); the number removed.</summary>
        public static int Remove<T>(this ICollection<T> items, Func<T, bool> match)
        {
            var hits = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Where(items, match));
            foreach (var item in hits) items.Remove(item);
            return hits.Count;
        }
    }
}
