/*
 * Assigns a storage bin to a stock-managed document line, taken from the item list of the
 * document's location. The location number comes from the header's USER_Standort user property,
 * and "ohne" is used when it is blank. The bin is set only if the location lists the line's item
 * and variant with a nonzero bin ID. In that case the bin's short name is looked up and passed
 * together with the ID. Any exception is logged and rethrown to the caller.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Standort.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Belegsteuerung.Helper
{
    public static class ZubehoerHelper
    {
        public static void SetLagerplatz(Mandant mandant, BelegPosition position)
        {
            try
            {
                // Lines without stock management never get a bin.
                if (!position.HatLagerfuehrung)
                    return;

                var standortnummer = ConversionHelper.ToString(position.Parent.UserProperties["USER_Standort"].Value);
                if (string.IsNullOrWhiteSpace(standortnummer))
                    standortnummer = "ohne";

                var standort = StandortData.Get(mandant, standortnummer);
                if (standort == null)
                    return;

                if (!standort.Artikel.Any(p => p.Artikelnummer == position.Artikelnummer && p.AuspraegungID == position.AuspraegungsHandle))
                    return;

                var standortArtikel = standort.Artikel.FirstOrDefault(p => p.Artikelnummer == position.Artikelnummer && p.AuspraegungID == position.AuspraegungsHandle);

                // A bin ID of 0 means the location has no bin for this item, so the line is left
                // unchanged.
                if(standortArtikel.PlatzID != 0)
                {
                    var lagerplatz = mandant.MainDevice.Entities.Lagerplaetze.GetItem(standortArtikel.PlatzID, mandant.Id).KurzbezeichnungValue;
                    position.SetLagerplatz(standortArtikel.PlatzID, lagerplatz);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // The bare throw keeps the original stack trace after logging.
                throw;
            }
        }
    }
}
