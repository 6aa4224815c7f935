using System.Collections.Generic;
using System.Linq;

namespace belnetor.RENROZO.Helpers
{
    /// <summary>
    /// Helpers of the RENROZO base.
    /// </summary>
    public static class BasicFunctions
    {
        /// <summary>
        /// Splits a set into parts of at most <paramref name="size"/> items, in the set's order.
        /// </summary>
        public static IEnumerable<IEnumerable<T>> SplitHashSet<T>(HashSet<T> set, int size)
        {
            var list = set.ToList();
            for (int i = 0; i < list.Count; i += size)
                yield return list.Skip(i).Take(size).ToList();
        }
    }
}
