// Stand-in for the Renlarex host: AddRange on any collection (Renlarex.Core.Tools), as List<T>.AddRange.
using System.Collections.Generic;

namespace Renlarex.Core.Tools
{
    public static class CollectionExtensions
    {
        public static void AddRange<T>(this ICollection<T> collection, IEnumerable<T> items)
        {
            foreach (var item in items) collection.Add(item);
        }
    }
}
