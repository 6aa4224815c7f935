/*
 * Copies a timestamp between a serial number position's bag and a data container's VersionStamp
 * for the stock booking assistant proxy. Entry dispatches on ListId to one handler per direction.
 * Every method logs an exception and rethrows it.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.VEStammdaten.GARRITIX
{
  using System;

  using Renlarex.Core.Tools;
  using Renlarex.OfficeLine.Shared.Customizing;
    using Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine;
    using belnetor.Sage100.Integration.Logging;

    /// <summary>
    /// Klasse, die den Aufruf aus der Kundenbibliothek übernimmt.
    /// Die einzelnen DCMs brauchen auch nicht je einzeln in der Advanced Config verdrahtet werden.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
  {
    /// <summary>
    /// Calllback GARRITIX Methode für alle aktuell zu unterstützenden GARRITIX-Ids.
    /// </summary>
    public bool Entry(IGarritixContext context)
    {
      // One callback serves several GARRITIX ids; unknown ids fall through and still return true.
      try
      {
        switch (context.ListId)
        {
          case GarritixDefinitionManager.GarritixListId.LagerbuchungAssistentProxySeriennummerToContainer:
            // Casts to the context type that belongs to this ListId; a context of another type
            // would throw InvalidCastException, which is logged and rethrown.
            this.HandleLagerbuchungAssistentProxySeriennummerToContainer((GarritixContextLagerbuchungAssistentProxySeriennummerToContainer)context);
            break;
          case GarritixDefinitionManager.GarritixListId.LagerbuchungAssistentProxyContainerToSeriennummer:
            this.HandleLagerbuchungAssistentProxyContainerToSeriennummer((GarritixContextLagerbuchungAssistentProxyContainerToSeriennummer)context);
            break;
        }

        return true;
      }
      catch (Exception ex)
      {
        // A bare throw keeps the original stack trace while the GARRITIX caller still receives the
        // exception.
        TraceLog.LogException(ex);
        throw;
      }
    }

    private void HandleLagerbuchungAssistentProxySeriennummerToContainer(GarritixContextLagerbuchungAssistentProxySeriennummerToContainer context)
    {
      try
      {
        SeriennummerPosition seriennummerPosition = context.SeriennummerPosition;
        Renlarex.Core.Data.DataContainer dataContainer = context.DataContainer;

        // VersionStamp is set only when the bag has "Timestamp"; otherwise the container keeps its
        // existing stamp.
        if (seriennummerPosition.Bag.ExistParameter("Timestamp"))
        {
          dataContainer.VersionStamp = ConversionHelper.ToString(seriennummerPosition.Bag.StringValues["Timestamp"]);
        }
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    private void HandleLagerbuchungAssistentProxyContainerToSeriennummer(GarritixContextLagerbuchungAssistentProxyContainerToSeriennummer context)
    {
      try
      {
        SeriennummerPosition seriennummerPosition = context.SeriennummerPosition;
        Renlarex.Core.Data.DataContainer dataContainer = context.DataContainer;

        // This direction writes without checking, so the bag's "Timestamp" takes the container's
        // VersionStamp as it stands, replacing any earlier value.
        seriennummerPosition.Bag.StringValues["Timestamp"] = dataContainer.VersionStamp;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }
  }
}
