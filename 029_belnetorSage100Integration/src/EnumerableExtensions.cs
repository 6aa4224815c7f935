using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Integration;

/// <summary>
/// ForEach on any sequence, as List&lt;T&gt;.ForEach (the reservation capture 043 and the batch stock bookings 086 run
/// it over filtered sequences).
/// </summary>
public static class EnumerableExtensions
{
    public static void ForEach<T>(this IEnumerable<T> items, Action<T> action)
    {
        foreach (var item in items) action(item);
    }
}
