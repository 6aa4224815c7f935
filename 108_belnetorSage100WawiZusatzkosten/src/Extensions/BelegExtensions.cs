/*
 * Picks a usable handle for documents and positions: the saved Handle when it is positive,
 * otherwise HandleNew. For example, Handle 0 with HandleNew 57 gives 57.
 */
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Extensions;

public static class BelegExtensions
{
    public static int GetHandleOrHandleNew(this Beleg beleg)
    {
        return beleg.Handle > 0 ? beleg.Handle : beleg.HandleNew;
    }

    public static int GetHandleOrHandleNew(this BelegPosition pos)
    {
        return pos.Handle > 0 ? pos.Handle : pos.HandleNew;
    }

    /// <summary>
    /// Applies the same rule to the owning document's handle as seen from a position.
    /// </summary>
    public static int GetBelegHandleOrHandleNew(this BelegPosition pos)
    {
        return pos.BelegHandle > 0 ? pos.BelegHandle : pos.BelegHandleNew;
    }
}
