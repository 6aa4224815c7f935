/*
 * Reads the stock of one article and variant at one location. GetLagerplatzBestand returns flat
 * stock rows in a chosen unit, while GetPalettenBestandFlat loads the pallets that hold that stock
 * with their details. The second method reads six result sets in one batch and then attaches
 * locations, load carriers, positions, batches, serial numbers, scanned quantities and articles.
 * To do so it uses the distribution helpers of PaletteData.
 */
using Dapper;

using belnetor.Extensions.Data;

using System.Collections.Generic;
using System.Data;
using System.Linq;


namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Datenzugriff auf den Palettenbestand.
    /// </summary>
    public static class PalettenBestandData
    {
        /// <summary>
        /// Liefert alle Palettenbestände an einem angegebenen Lagerplatz.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="artikelnummer"></param>
        /// <param name="auspraegungId"></param>
        /// <param name="platzId"></param>
        /// <param name="mengeart"></param>
        /// <returns></returns>
        public static IEnumerable<PalettenBestandItem> GetLagerplatzBestand(
            IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, int platzId, short mengeart)
        {
            // The base quantity is divided by the factor for @mengeart: 0 gives 1, 1 gives the
            // sales factor, 2 gives sales times packing factor, and 3 gives the stock factor. A
            // null or 0 factor counts as 1. For example, MengeBasis 24 with mengeart 2, sales
            // factor 2 and packing factor 6 gives 24 / 12 = 2. Unit and decimal places follow the
            // same switch. Any other mengeart gives null for all three, because the CASE has no
            // ELSE. The readuncommitted hints read without shared locks and may see uncommitted
            // rows.
            return conn.Query<PalettenBestandItem>(
            @"select p.Versandeinheit, p.Belegjahr, p.StID,
                        p.Artikelnummer, a.Bezeichnung1, a.Bezeichnung2, a.Matchcode,
                        p.AuspraegungID, p.AuspraegungText, 
p.MengeBasis 
/
case @mengeart
when 0
then 1 
when 1
then iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1,a.UmrechnungsfaktorVK)
when 2
then (iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK) *  iif(isnull(a.UmrechnungsfaktorVPVK, 0) = 0, 1, a.UmrechnungsfaktorVPVK))
when 3
then iif(isnull(a.UmrechnungsFaktorLME, 0) = 0, 1,a.UmrechnungsFaktorLME)
end as 
Bestand,
@mengeart Mengeart,
case @mengeart 
when 0
then a.Basismengeneinheit
when 1
then a.Verkaufsmengeneinheit
when 2
then isnull(a.VerpackungseinheitVK, a.Verkaufsmengeneinheit)
when 3
then a.Lagermengeneinheit
end Mengeneinheit,
case
 @mengeart 
 when 0 then a.DezimalstellenBasis
 when 1 then a.DezimalstellenVK
 when 2 then a.DezimalstellenVK
 when 3 then a.DezimalstellenLager
 end Dezimalstellen
                       from abavwMdePalettenBestand p with(readuncommitted)
                       inner join khkartikel a with(readuncommitted)
                       on p.Mandant = a.Mandant and p.Artikelnummer = a.Artikelnummer
                       where p.Mandant = @manId
                       and p.LagerplatzID = @platzId
                       and p.Artikelnummer = @artikelnummer
                       and p.AuspraegungID = @auspraegungId",
                            new
                            {
                                @manId = manId,
                                @artikelnummer = artikelnummer,
                                @auspraegungId = auspraegungId,
                                @platzId = platzId,
                                @mengeart = mengeart
                            }, trans);
        }

        /// <summary>
        /// Bestehende Palettenbestände anhand eines Artikels auf einem Lagerplatz abrufen.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="artikelnummer"></param>
        /// <param name="auspraegungId"></param>
        /// <param name="platzId"></param>
        /// <returns></returns>
        public static IEnumerable<PalettenItem> GetPalettenBestandFlat(
            IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, int platzId)
        {
            // Each set is limited to rows whose stock view entry has Mengebasis above 0. Pallets
            // and load carriers use EXISTS, so each row comes once even when several positions
            // match. Positions, batches, serial numbers and scanned rows join on StId as well, so
            // only positions of this article and variant are loaded.
            var getPalBest= " select p.* from abaPaletten p where exists (select 1 from abavwMdePalettenBestand tp where " +
                "p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr " +
                "and tp.Mandant = @manId " +
                "and tp.LagerplatzID = @platzId " +
                "and tp.Artikelnummer = @artikelnummer " +
                "and tp.AuspraegungID = @auspraegungId " +
                    // wegen des Rundungsfehlers Null setzen
                "and tp.Mengebasis > 0); " +
                // Ladungsträger
                "select p.* from abaPalettenLadungstraeger p where exists (select 1 from abavwMdePalettenBestand tp where p.Mandant = tp.Mandant " +
                "and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr " +
                "and tp.Mandant = @manId " +
                "and tp.LagerplatzID = @platzId " +
                "and tp.Artikelnummer = @artikelnummer " +
                "and tp.AuspraegungID = @auspraegungId " +
                    // wegen des Rundungsfehlers Null setzen
                "and tp.Mengebasis > 0); " +
                // PalPos
                "select * from abaPalettenPos p inner join abavwMdePalettenBestand tp on p.Mandant = tp.Mandant " +
                "and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr and p.StId = tp.StId " +
                "where tp.Mandant = @manId " +
                "and tp.LagerplatzID = @platzId " +
                "and tp.Artikelnummer = @artikelnummer " +
                "and tp.AuspraegungID = @auspraegungId " +
                    // wegen des Rundungsfehlers Null setzen
                "and tp.Mengebasis > 0; " +
                // PalPosChargen
                "select * from abaPalettenPosChargen p inner join abavwMdePalettenBestand tp on p.Mandant = tp.Mandant " +
                "and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr and p.StId = tp.StId " +
                "where tp.Mandant = @manId " +
                "and tp.LagerplatzID = @platzId " +
                "and tp.Artikelnummer = @artikelnummer " +
                "and tp.AuspraegungID = @auspraegungId " +
                    // wegen des Rundungsfehlers Null setzen
                "and tp.Mengebasis > 0; " +
                // PalPosSerienNr
                "select * from abaPalettenPosSerienNr p inner join abavwMdePalettenBestand tp on p.Mandant = tp.Mandant " +
                "and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr and p.StId = tp.StId " +
                "where tp.Mandant = @manId " +
                "and tp.LagerplatzID = @platzId " +
                "and tp.Artikelnummer = @artikelnummer " +
                "and tp.AuspraegungID = @auspraegungId " +
                    // wegen des Rundungsfehlers Null setzen
                "and tp.Mengebasis > 0; " +
                // Gescannte Positionen
                "select * from abaTmpMDEGescanntePositionen p inner " +
                "join abavwMdePalettenBestand tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit " +
                "and p.Belegjahr = tp.BelegJahr and p.StId = tp.StId " +
                "where tp.Mandant = @manId " +
                "and tp.LagerplatzID = @platzId " +
                "and tp.Artikelnummer = @artikelnummer " +
                "and tp.AuspraegungID = @auspraegungId " +
                    // wegen des Rundungsfehlers Null setzen
                "and tp.Mengebasis > 0;";
            // Positions are read here with their own user field list.
            var paletteUserFielList = conn.GetUserDefinedFields(trans, new PalettenItem().UserDefinedFieldsClassName);
            // Both field lists are fetched before the reader opens, and the reads below use them
            // for pallets and positions.
            var palPosUserFielList = conn.GetUserDefinedFields(trans, new PalettenPosItem().UserDefinedFieldsClassName);

            List<PalettenItem> palettes;
            List<PalettenLadungstraegerItem> ladungstraegern;
            List<PalettenPosItem> positionen;
            List<PalettenPosChargenItem> chargen;
            List<PalettenPosSerienNrItem> serien;
            List<GescanntePositionItem> gescanntePositions;

            // As with the other reads, the transaction is passed to this call.
            using (var reader = conn.ExecuteReader(
                getPalBest, new
                {
                    @manId = manId,
                    @artikelnummer = artikelnummer,
                    @auspraegungId = auspraegungId,
                    @platzId = platzId
                }, trans))
            {
                // The reads follow the order of the six SELECT statements in the script, with
                // NextResult between sets.
                palettes = reader.ReadWithUserFields<PalettenItem>(paletteUserFielList).ToList();
                reader.NextResult();
                ladungstraegern = reader.Parse<PalettenLadungstraegerItem>().ToList();
                reader.NextResult();
                positionen = reader.ReadWithUserFields<PalettenPosItem>(palPosUserFielList).ToList();
                reader.NextResult();
                chargen = reader.Parse<PalettenPosChargenItem>().ToList();
                reader.NextResult();
                serien = reader.Parse<PalettenPosSerienNrItem>().ToList();
                reader.NextResult();
                gescanntePositions = reader.Parse<GescanntePositionItem>().ToList();
                reader.NextResult();
            }

            var locations = new List<LagerplaetzeItem>();
            // No ID 0 is filtered out here. A pallet without a location asks for ID 0 and throws
            // ArgumentException when that lookup returns null.
            foreach (var lagPlatzId in palettes.Select(a => a.LagerplatzID.GetValueOrDefault()).Distinct())
            {
                var lagerPlatz = LagerplatzData.Get(conn, trans, manId, lagPlatzId)
                    ?? throw new System.ArgumentException(string.Format("Palette.Lagerplatz = {0}", lagPlatzId));
                locations.Add(lagerPlatz);
            }

            foreach (var pal in palettes)
            {
                pal.LagerPlatz = locations.Find(a => pal.LagerplatzID.GetValueOrDefault() == a.PlatzID);
                // Load carriers are matched to their pallet by Versandeinheit and BelegJahr.
                pal.Ladungstraegern = ladungstraegern
                    .Where(a => a.Versandeinheit == pal.Versandeinheit && a.BelegJahr == pal.Belegjahr).ToList();
                // Scanned quantities are passed in, so they are merged into the positions through
                // the helper's sub-position step.
                PaletteData.DistributePositionen(pal, positionen, chargen, serien, gescanntePositions);
            }

            // Articles are looked up once for all positions read.
            PaletteData.DistributeArtikeln(conn, trans, positionen);

            // The pallets come back as a flat list, and no sub-pallet links are built here.
            return palettes;
        }
    }
}
