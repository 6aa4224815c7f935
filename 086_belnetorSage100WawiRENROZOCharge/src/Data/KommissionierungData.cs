/*
 * Lists the abaKomBelege documents for one client in which a given batch of an article and variant
 * was booked. A single query joins document headers, their positions, the batch rows of those
 * positions and the ELBELORChargen batch master. It groups the result and maps each row onto
 * ChargeKommissionierungItem, with the anonymous object supplying the @ parameters.
 */
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    public static class KommissionierungData
    {
        public static IEnumerable<ChargeKommissionierungItem> GetChargeKommissionierungen(Mandant man, string artikelnummer, int auspraegungId, string charge)
        {
            // The grouping uses client, Belegjahr, Belegdatum and A0Empfaenger rather than a
            // document id. Documents with the same year, date and recipient therefore merge into
            // one row: MengeCharge sums their batch quantities and MIN picks one value for the
            // other columns. Example: two positions with batch quantities 3 and 5 on the same date
            // for the same recipient give one row with MengeCharge 8. RowNumber counts rows by
            // date, then recipient. The inner join to ELBELORChargen drops positions whose batch
            // has no master record with the same article and variant.
            var sql = @"SELECT
                ROW_NUMBER() OVER(ORDER BY abaKomBelege.Belegdatum, abaKomBelege.A0Empfaenger ASC) AS RowNumber
                , MIN(abaKomBelege.Belegjahr) AS Belegjahr
                , MIN(abaKomBelege.A0Empfaenger) AS A0Empfaenger 
                , MIN(abaKomBelege.A0Matchcode) AS A0Matchcode
                , MIN(abaKomBelege.Belegdatum) AS Belegdatum 
                , abaKomBelegePositionen.Artikelnummer AS Artikelnummer 
                , MIN(abaKomBelegePositionen.MengeBasiseinheit) AS MengeBasiseinheit
                , MIN(abaKomBelegePositionen.MengeBasisNKS) AS MengeBasisNKS 
                , abaKomBelegePositionenChargen.Charge AS Charge 
                , SUM(abaKomBelegePositionenChargen.Menge) AS MengeCharge 
                , ELBELORChargen.abaArtikelCharge AS abaArtikelCharge
                FROM abaKomBelege WITH (ReadUnCommitted)
                INNER JOIN abaKomBelegePositionen WITH (ReadUnCommitted) 
                  ON abaKomBelegePositionen.BelID = abaKomBelege.BelID 
                  AND abaKomBelegePositionen.Mandant = abaKomBelege.Mandant
                INNER JOIN abaKomBelegePositionenChargen WITH (ReadUnCommitted) 
                  ON abaKomBelegePositionenChargen.Mandant = abaKomBelegePositionen.Mandant 
                  AND abaKomBelegePositionenChargen.BelPosId = abaKomBelegePositionen.BelPosId
                INNER JOIN ELBELORChargen WITH(READUNCOMMITTED) 
                  ON (ELBELORChargen.Mandant = abaKomBelegePositionen.Mandant)
                  AND (ELBELORChargen.Charge = abaKomBelegePositionenChargen.Charge)
                  AND (ELBELORChargen.Artikel = abaKomBelegePositionen.Artikelnummer)
                  AND (ELBELORChargen.AuspraegungID = abaKomBelegePositionen.AuspraegungID)
                WHERE abaKomBelegePositionen.Mandant = @Mandant 
                AND abaKomBelegePositionen.Artikelnummer = @Artikelnummer
                AND abaKomBelegePositionen.AuspraegungID = @AuspraegungID
                AND abaKomBelegePositionenChargen.Charge = @Charge
                GROUP BY abaKomBelege.Mandant, abaKomBelege.Belegjahr, abaKomBelege.Belegdatum, abaKomBelege.A0Empfaenger 
                , abaKomBelegePositionen.Mandant, abaKomBelegePositionen.Artikelnummer, abaKomBelegePositionen.AuspraegungID, abaKomBelegePositionenChargen.Charge 
                , ELBELORChargen.abaArtikelCharge";
            var p = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                Charge = charge
            };
            // The property names of p match the @ placeholders in the query.
            return man.MainDevice.Query<ChargeKommissionierungItem>(sql, p);
        }
    }
}
