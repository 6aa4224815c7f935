/*
 * Loads reservations that are not marked deleted and fills each one's BestandBasis with current
 * stock. Get filters by client and optionally by article variant and place, and
 * GetVersandeinheitReservierungen filters by shipping unit. GetVersandeinheitReservierungen always
 * passes its rows to InitBestand, while Get does so only when an article is given. InitBestand
 * groups the rows by article and variant and reads either batch stock or total article stock.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{
    public static class ReservierungenData
    {
        public static IEnumerable<ReservierungItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string? artikel, int? auspraegungId, int? platzId)
        {
            var sql = @"select * from abaReservierungen with (readuncommitted)
where Mandant = @manId and IstGeloescht != -1";
            if (!string.IsNullOrWhiteSpace(artikel)) sql += @" and Artikelnummer = @artikel and AuspraegungID = @auspraegungId";
            // A null or non-positive platzId adds no place filter. Otherwise both the reservations
            // on that place and those without a place are returned.
            if (platzId > 0) sql += @" and (PlatzID = @platzId or isnull(PlatzID,0) = 0)";

            // Dapper buffers the rows by default, so the BestandBasis values that InitBestand sets
            // stay on the returned items.
            var result = conn.Query<ReservierungItem>(sql, param: new { manId, artikel, auspraegungId, platzId }, transaction: trans);

            if (!string.IsNullOrWhiteSpace(artikel))
            {
                InitBestand(conn, trans, manId, result);
            }
            
            return result;
        }

        public static IEnumerable<ReservierungItem> GetVersandeinheitReservierungen(IDbConnection conn, IDbTransaction trans, 
                short manId, long versandeinheit, short belegjahr)
        {
            var sql = @"select * from abaReservierungen with (readuncommitted)
where Mandant = @manId and Versandeinheit = @versandeinheit and Belegjahr = @belegjahr and IstGeloescht != -1";

            var result = conn.Query<ReservierungItem>(sql, param: new { manId, versandeinheit, belegjahr }, transaction: trans);

            InitBestand(conn, trans, manId, result);

            return result;
        }

        /// <summary>
        /// Reservations without an article number are ignored, and a null variant groups as 0.
        /// </summary>
        private static void InitBestand(IDbConnection conn, IDbTransaction? trans, short manId, IEnumerable<ReservierungItem> reservierungen)
        {
            var groupedData = reservierungen.Where(a => !string.IsNullOrWhiteSpace(a.Artikelnummer))
                    .GroupBy(a => new { a.Artikelnummer, auspraegungId = a.AuspraegungID.GetValueOrDefault() })
                    .Select(a => new { a.Key.Artikelnummer, a.Key.auspraegungId, Items = a.ToList() });

            foreach (var item in groupedData)
            {
                var hasCharge = item.Items.Any(a => !string.IsNullOrWhiteSpace(a.Charge));

                decimal bestand = default;
                // If any reservation in the group has a batch, batch stock is read for all batches
                // named anywhere in the reservation list. Each batched reservation then gets the
                // sum of the rows whose batch matches, ignoring case. Unbatched reservations in
                // that group keep their BestandBasis.
                if (hasCharge)
                {
                    var chargenBestand = ChargeBestandData.GetChargeBestand(conn, trans, manId, default,
                        item.Artikelnummer, item.auspraegungId, reservierungen.Where(a => !string.IsNullOrWhiteSpace(a.Charge)).Select(a => a.Charge).Distinct().ToArray());

                    if (chargenBestand != null)
                    {
                        foreach (var res in item.Items.Where(a => !string.IsNullOrEmpty(a.Charge)))
                        {
                            res.BestandBasis = chargenBestand.Where(a => a.Charge.ToLower() == res.Charge.ToLower()).Sum(a => a.Bestand);
                        }
                    }
                }
                else
                {
                    // Otherwise every reservation of the group gets the article variant's total
                    // stock, summed over all entries that GetBestand returns.
                    bestand = ArtikelBestandData.GetBestand(conn, trans, manId, item.Artikelnummer, item.auspraegungId, default, default, false).Sum(a => a.Value.Bestand);
                    foreach (var res in item.Items)
                    {
                        res.BestandBasis = bestand;
                    }
                }
            }
        }
    }
}
