/*
 * Picks the mandant provider for a connection.
 */
using System;

using belnetor.Shared.Data;

using NLog;

namespace belnetor.Sage100.Integration;

public class MandantProviderFactory
{
    private static Logger logger = LogManager.GetCurrentClassLogger();

    public static IMandantProvider GetMandantProvider(DataConnection connection)
    {
        IMandantProvider mp;
        // Connections without an Office Line definition get the empty provider.
        if (!connection.OLConnectionDefined) mp = new MandantProviderEmpty();
        else
        {
            try
            {
                mp = new MandantProvider() ?? throw new Exception("Failed to Initialize MandantProvider");
            }
            catch (Exception e)
            {
                // If constructing the real provider throws, the error is logged and the empty
                // provider is used instead.
                logger.Error(e);
                mp = new MandantProviderEmpty();
            }
        }

        return mp;
    }
}
