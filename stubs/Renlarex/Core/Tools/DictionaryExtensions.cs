// Stand-in for the Renlarex host's dictionary helper (Renlarex.Core.Tools): the value of a key, or the type's default when
// the key is missing.
using System.Collections.Generic;

namespace Renlarex.Core.Tools
{
    public static class DictionaryExtensions
    {
        public static TValue TryGetValueEx<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key) =>
            dictionary.TryGetValue(key, out var value) ? value : default(TValue);
    }
}
