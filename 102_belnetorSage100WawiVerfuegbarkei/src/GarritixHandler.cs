using System;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Shared.Customizing;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.GARRITIX;

/// <summary>
/// Callback whose entry point always reports success; any exception is logged and rethrown to the
/// caller.
/// </summary>
public class GarritixHandler : IGarritixCallback
{
    public bool Entry(IGarritixContext context)
    {
        try
        {
            // The list id is read but not used to branch, so every GARRITIX list gets the same result.
            var nr = context.ListId;

            return true;
        }
        catch (Exception ex)
        {
            TraceLog.LogException(ex);
            throw;
        }
    }
}
