/*
 * Supplies a lazy DistinctBy for netstandard2.0. Items stream through in source order, and only
 * the first item for each key is yielded, because HashSet.Add returns false for a key already
 * seen.
 */
namespace belnetor.MdeNext.Data
{
    // Enumerable.DistinctBy came with .NET 6; netstandard2.0 lacks it.
    internal static class EnumerableExtensions
    {
        public static IEnumerable<T> DistinctBy<T, TKey>(this IEnumerable<T> source, Func<T, TKey> keySelector)
        {
            var seen = new HashSet<TKey>();
            foreach (var item in source)
            {
                if (seen.Add(keySelector(item)))
                {
                    yield return item;
                }
            }
        }
    }
}
