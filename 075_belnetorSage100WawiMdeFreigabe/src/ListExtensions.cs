using System;
using System.Collections.Generic;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Mde.Freigabe
{
    /// <summary>
    /// Removes the matching items of a list (the release filter of BelegfreigabeSage100Data); the
    /// removal itself is the host's CollectionExtensions.Remove.
    /// </summary>
    public static class ListExtensions
    {
        public static int Remove<T>(List<T> items, Func<T, bool> match)
        {
            return CollectionExtensions.Remove(items, match);
        }
    }
}
