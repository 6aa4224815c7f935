/*
 * Sums the base-unit quantity already ordered for one article variant and recipient account over
 * purchase or sales document lines. It can leave out one line and limit the delivery dates.
 */
using System;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class BelegeData
    {
        public static decimal GetMengeBestellt(Mandant man, BelegPosition pos, int? exceptBelPosId, DateTime? datumVon, DateTime? datumBis)
        {
            // Each line's MengeBasis is multiplied by its document type's GGBestelltWirkung, so a
            // negative factor lowers the total. ISNULL yields 0 when no line matches.
            var sql = "SELECT ISNULL(SUM(bp.MengeBasis * ba.GGBestelltWirkung), 0) AS MengeBestellt";
            sql += " FROM ELBELOR$&$BelegePositionen bp WITH (ReadUnCommitted)";
            sql += "  INNER JOIN ELBELOR$&$Belege b WITH (ReadUnCommitted)";
            sql += "   ON b.Mandant = bp.Mandant";
            sql += "   AND b.BelID = bp.BelID";
            sql += "  INNER JOIN ELBELOR$&$Belegarten ba WITH (ReadUnCommitted)";
            sql += "   ON ba.Kennzeichen = b.Belegkennzeichen";
            sql += " WHERE ba.GGBestellt = -1";
            sql += " AND b.A0Empfaenger = @A0Empfaenger";
            sql += " AND bp.Mandant = @Mandant";
            sql += " AND bp.Artikelnummer = @Artikelnummer";
            sql += " AND bp.AuspraegungID = @AuspraegungID";

            // Leaving one BelPosID out keeps that line's own quantity from being counted in the
            // sum.
            if (exceptBelPosId.HasValue)
                sql += " AND NOT bp.BelPosID = @ExBelPosID";

            // Each bound is added only when it is set and accepted by IsValidDate. Both values are
            // always bound as parameters, but an unused one is never referenced by the SQL.
            if (datumVon.HasValue && DateTimeHelper.IsValidDate(datumVon))
                sql += " AND bp.Liefertermin >= @DatumVon";
            if (datumBis.HasValue && DateTimeHelper.IsValidDate(datumBis))
                sql += " AND bp.Liefertermin <= @DatumBis";

            // EK swaps the placeholder for the purchase table prefix, and every other entry kind
            // swaps it for the sales prefix.
            if (pos.Erfassungsart == Erfassungsart.EK)
                sql = sql.Replace("$&$", "EK");
            else
                sql = sql.Replace("$&$", "VK");

            var p = new
            {
                Mandant = man.Id,
                A0Empfaenger = pos.Parent.A0Konto,
                Artikelnummer = pos.Artikelnummer,
                AuspraegungID = pos.AuspraegungsHandle,
                ExBelPosID = exceptBelPosId,
                DatumVon = datumVon,
                DatumBis = datumBis,
            };

            return GenericDeviceDapper.ExecuteScalar<decimal>(man.MainDevice, sql, p);
        }
    }
}
