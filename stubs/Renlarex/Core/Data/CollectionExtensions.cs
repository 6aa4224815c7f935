// Stand-in for the Renlarex host: ForEach on any sequence (Renlarex.Core.Data), as List<T>.ForEach.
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
    }
}
