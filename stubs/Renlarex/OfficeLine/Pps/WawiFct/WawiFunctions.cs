// Stand-in for the Renlarex host: merchandise functions for production, the cost price of a production order
// (Renlarex.OfficeLine.Pps.WawiFct.WawiFunctions).
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Pps.WawiFct
{
    public static class WawiFunctions
    {
        /// <summary>The cost price of one produced unit: the material positions (MA) of the order, price times
        /// quantity per unit divided by the conversion factor (0 counts as 1), rounded to 4 decimals.</summary>
        public static decimal GetEinstandspreis(Mandant mandant, int belegHandle)
        {
            var sum = mandant.MainDevice.Lookup.Sum("ISNULL(Preis, 0) * ISNULL(Menge, 0) / (CASE WHEN ISNULL(Umrechnungsfaktor, 0) = 0 THEN 1 ELSE Umrechnungsfaktor END)",
                "ELBELORPpsFaBelegePositionen", "Mandant = " + mandant.Id + " AND BelID = " + belegHandle + " AND RessourceTyp = 'MA'");
            return Mathematic.Round(sum, 4);
        }

        public static decimal GetEinstandspreis(Mandant mandant, int belegHandle, string artikelnummer, int auspraegungsHandle, short gemeinkostenZuschlagsArt,
                                                short kostenberechnungsArt, bool istEnde, bool mitRundung)
            => GetEinstandspreis(mandant, belegHandle);
    }
}
