/*
 * Reads pallet stock of one article variant from the view abavwMdePalettenBestand.
 * GetPalettenBestandQuery builds the shared SQL that sums stock per pallet position in a chosen
 * unit. GetLagerplatzBestand runs that SQL directly, and GetLagerplatzBestandVater wraps it to
 * total the stock per parent pallet. GetPalettenBestandFlat instead loads the full pallet graph in
 * one multi-result query, then fetches the storage places and passes positions, batches, serial
 * numbers and scanned rows to PaletteData.
 */
using Dapper;
using belnetor.Data;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System;

namespace belnetor.MdeNext.Data
{

    public class PalettenBestandData
    {
        /// <summary>
        /// Returns one row per pallet position with stock in the unit given by mengeart (0 to 3). A
        /// platzId of 0 or less returns stock on every storage place.
        /// </summary>
        public static IEnumerable<PalettenBestandItem> GetLagerplatzBestand(IDbConnection conn, IDbTransaction trans, short manId,
                        string artikelnummer, int auspraegungId, int platzId, short mengeart)
        {
            var sql = GetPalettenBestandQuery(platzId);

            return conn.Query<PalettenBestandItem>(sql, param: new { manId, artikelnummer, auspraegungId, platzId, mengeart }, transaction: trans);
        }

        /// <summary>
        /// Gives the same stock as GetLagerplatzBestand, but totalled per parent pallet, with StID
        /// set to 0 and place, place name, blocked-store flag and release status taken from the
        /// parent. Pallets with no parent, or whose parent has no matching place row, drop out
        /// through the inner joins. platzId filters by the place of the child pallets, not the
        /// parent.
        /// </summary>
        public static IEnumerable<PalettenBestandItem> GetLagerplatzBestandVater(IDbConnection conn, IDbTransaction trans, short manId,
                        string artikelnummer, int auspraegungId, int platzId, short mengeart)
        {
            // The CTE column list must name the 18 columns of GetPalettenBestandQuery in the same
            // order, because CTE columns map by position. A column added to the inner query needs
            // a matching name here.
            var sql = @"with Paletten (Mandant, Versandeinheit, Belegjahr, StID, FreigabeStatus, Artikelnummer, Bezeichnung1, Bezeichnung2, Matchcode, AuspraegungID, AuspraegungText, Bestand, Mengeart, Mengeneinheit, Dezimalstellen
                   , LagerplatzId, Kurzbezeichnung, IstSperrlager) as (";
            sql += GetPalettenBestandQuery(platzId);
            sql += @") select pV.Versandeinheit, pV.Belegjahr, 0 as StID, pV.FreigabeStatus, Paletten.Artikelnummer, Paletten.Bezeichnung1, Paletten.Bezeichnung2
  , Paletten.Matchcode, Paletten.AuspraegungID, Paletten.AuspraegungText, SUM(Paletten.Bestand) AS Bestand, Paletten.Mengeart, Paletten.Mengeneinheit, Paletten.Dezimalstellen
  , pV.LagerplatzId, lp.Kurzbezeichnung, lo.IstSperrlager
from Paletten 
inner join abaPaletten p with (readuncommitted) 
	on p.Mandant = Paletten.Mandant
	and p.Versandeinheit = Paletten.Versandeinheit
	and p.Belegjahr = Paletten.Belegjahr
inner join abaPaletten pV with (readuncommitted) 
  on pV.Mandant = p.Mandant
  and pV.Versandeinheit = p.VaterVersandeinheit
  and pV.Belegjahr = p.VaterBelegjahr
inner join ELBELORLagerplaetze lp with(readuncommitted) 
  on pV.Mandant = lp.Mandant
  and pV.lagerplatzid = lp.PlatzID
inner join ELBELORLagerorte lo with(readuncommitted) 
  on lp.Mandant = lo.Mandant
  and lp.Lagerkennung = lo.Lagerkennung
group by pV.Versandeinheit, pV.Belegjahr, pV.FreigabeStatus, Paletten.Artikelnummer, Paletten.Bezeichnung1, Paletten.Bezeichnung2, Paletten.Matchcode, Paletten.AuspraegungID, Paletten.AuspraegungText, Paletten.Mengeart, Paletten.Mengeneinheit, Paletten.Dezimalstellen                   , pV.LagerplatzId, lp.Kurzbezeichnung, lo.IstSperrlager";

            return conn.Query<PalettenBestandItem>(sql, param: new { manId, artikelnummer, auspraegungId, platzId, mengeart }, transaction: trans);
        }

        /// <summary>
        /// Returns the full pallets that hold stock (Mengebasis &gt; 0) of the article variant on
        /// one place, with carriers, positions, batches, serial numbers and scanned positions
        /// attached. The position-level sets join the view on StId, so only positions that
        /// themselves have stock are loaded.
        /// </summary>
        public static IEnumerable<PalettenItem> GetPalettenBestandFlat(IDbConnection conn, IDbTransaction? trans, short manId,
                        string artikelnummer, int auspraegungId, int platzId)
        {
            var sql = @" select p.* from abaPaletten p 
where exists (select 1 from abavwMdePalettenBestand tp 
	where p.Mandant = tp.Mandant
	and p.Versandeinheit = tp.Versandeinheit
	and p.Belegjahr = tp.BelegJahr
	and tp.Mandant = @manId and tp.LagerplatzID = @platzId and tp.Artikelnummer = @artikelnummer and tp.AuspraegungID = @auspraegungId and tp.Mengebasis > 0);
select p.* from abaPalettenLadungstraeger p 
where exists (select 1 from abavwMdePalettenBestand tp 
	where p.Mandant = tp.Mandant
	and p.Versandeinheit = tp.Versandeinheit
	and p.Belegjahr = tp.BelegJahr
	and tp.Mandant = @manId and tp.LagerplatzID = @platzId and tp.Artikelnummer = @artikelnummer and tp.AuspraegungID = @auspraegungId and tp.Mengebasis > 0);
select * from abaPalettenPos p 
inner join abavwMdePalettenBestand tp 
	on p.Mandant = tp.Mandant
	and p.Versandeinheit = tp.Versandeinheit
	and p.Belegjahr = tp.BelegJahr
	and p.StId = tp.StId
where tp.Mandant = @manId and tp.LagerplatzID = @platzId and tp.Artikelnummer = @artikelnummer and tp.AuspraegungID = @auspraegungId and tp.Mengebasis > 0;
select * from abaPalettenPosChargen p 
inner join abavwMdePalettenBestand tp 
	on p.Mandant = tp.Mandant
	and p.Versandeinheit = tp.Versandeinheit
	and p.Belegjahr = tp.BelegJahr
	and p.StId = tp.StId
where tp.Mandant = @manId and tp.LagerplatzID = @platzId and tp.Artikelnummer = @artikelnummer and tp.AuspraegungID = @auspraegungId and tp.Mengebasis > 0;
select * from abaPalettenPosSerienNr p 
inner join abavwMdePalettenBestand tp 
	on p.Mandant = tp.Mandant
	and p.Versandeinheit = tp.Versandeinheit
	and p.Belegjahr = tp.BelegJahr
	and p.StId = tp.StId
where tp.Mandant = @manId and tp.LagerplatzID = @platzId and tp.Artikelnummer = @artikelnummer and tp.AuspraegungID = @auspraegungId and tp.Mengebasis > 0;
select * from abaTmpMDEGescanntePositionen p 
inner join abavwMdePalettenBestand tp 
	on p.Mandant = tp.Mandant
	and p.Versandeinheit = tp.Versandeinheit
	and p.Belegjahr = tp.BelegJahr
	and p.StId = tp.StId
where tp.Mandant = @manId and tp.LagerplatzID = @platzId and tp.Artikelnummer = @artikelnummer and tp.AuspraegungID = @auspraegungId and tp.Mengebasis > 0;";

            // User field definitions are loaded before the reader opens, and the storage places
            // only after it is disposed, so no other command runs on the connection while the
            // reader is open.
            var palUdfs = UserDefinedFieldsProvider.Get(conn, trans, new PalettenItem().UserDefinedFieldsClassName);
            var posUdfs = UserDefinedFieldsProvider.Get(conn, trans, new PalettenPosItem().UserDefinedFieldsClassName);
            var platzUdfs = UserDefinedFieldsProvider.Get(conn, trans, new LagerplaetzeItem().UserDefinedFieldsClassName);

            List<PalettenItem> result;
            List<PalettenLadungstraegerItem> ladungstraeger;
            List<PalettenPosItem> positions;
            List<PalettenPosChargenItem> posChargen;
            List<PalettenPosSerienNrItem> posSnr;
            List<GescanntePositionItem> gescanntePositionen;

            // The reader returns the six result sets in the order of the SQL batch. Each read must
            // follow that order, and each NextResult moves to the next set.
            using (var dr = conn.ExecuteReader(sql, param: new { manId, artikelnummer, auspraegungId, platzId }, transaction: trans))
            {
                result = dr.ReadWithUserFields<PalettenItem>(palUdfs).ToList();
                dr.NextResult();

                ladungstraeger = dr.Parse<PalettenLadungstraegerItem>().ToList();
                dr.NextResult();

                positions = dr.ReadWithUserFields<PalettenPosItem>(posUdfs).ToList();
                dr.NextResult();

                posChargen = dr.Parse<PalettenPosChargenItem>().ToList();
                dr.NextResult();

                posSnr = dr.Parse<PalettenPosSerienNrItem>().ToList();
                dr.NextResult();

                gescanntePositionen = dr.Parse<GescanntePositionItem>().ToList();
                dr.NextResult();
            }

            var lpResult = new List<LagerplaetzeItem>();
            // A null LagerplatzID is treated as 0. Each distinct place is loaded once, and an id
            // with no storage place row throws ArgumentException naming that id.
            foreach (var item in result.Select(a => a.LagerplatzID ?? 0).Distinct())
            {
                var lp = LagerplatzData.Get(conn, trans, manId, item)
                        ?? throw new ArgumentException($"Palette.Lagerplatz = {item}");

                lpResult.Add(lp);
            }

            foreach (var pal in result)
            {
                // Uses the same null-to-0 rule as the lookup above, so each pallet finds its
                // loaded place.
                pal.LagerPlatz = lpResult.FirstOrDefault(a => (pal.LagerplatzID ?? 0) == a.PlatzID);
                // Carriers are assigned by shipping unit and year.
                pal.Ladungstraegern = ladungstraeger.Where(a => a.Versandeinheit == pal.Versandeinheit && a.BelegJahr == pal.Belegjahr).ToList();

                // The full position, batch, serial and scan lists are passed for every pallet, not
                // filtered per pallet.
                PaletteData.DistributePositionen(pal, positions, posChargen, posSnr, gescanntePositionen);
            }

            // Runs once, after all pallets are filled, over the positions of every pallet
            // together.
            PaletteData.DistributeArtikeln(conn, trans, positions);

            return result;
        }

        private static string GetPalettenBestandQuery(int platzId)
        {
            // Bestand divides the base quantity by the factor for mengeart: 0 is the base unit, 1
            // the VK factor, 2 the VK times the VPVK factor, and 3 the LME factor. A null or 0
            // factor counts as 1. Example: mengeart 2, VK factor 10, VPVK 0 and MengeBasis 50 give
            // 50 / (10 * 1) = 5. Any other mengeart makes the case NULL, so Bestand, unit and
            // decimals come back null.
            var sql = @"select p.Mandant, p.Versandeinheit, p.Belegjahr, p.StID, p.FreigabeStatus, p.Artikelnummer, a.Bezeichnung1, a.Bezeichnung2
  , a.Matchcode, p.AuspraegungID, avt.AuspraegungText
  , SUM(p.MengeBasis
  / case @mengeart
	when 0 then 1 
	when 1 then iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1,a.UmrechnungsfaktorVK)
	when 2 then(iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK) * iif(isnull(a.UmrechnungsfaktorVPVK, 0) = 0, 1, a.UmrechnungsfaktorVPVK))
		  when 3 then iif(isnull(a.UmrechnungsFaktorLME, 0) = 0, 1,a.UmrechnungsFaktorLME)
  end) as Bestand, @mengeart Mengeart
  , case @mengeart
	when 0 then a.Basismengeneinheit
	when 1 then a.Verkaufsmengeneinheit
	when 2 then isnull(a.VerpackungseinheitVK, a.Verkaufsmengeneinheit)
	when 3 then a.Lagermengeneinheit 
  end Mengeneinheit
  , case @mengeart 
	when 0 then a.DezimalstellenBasis
	when 1 then a.DezimalstellenVK
	when 2 then a.DezimalstellenVK
	when 3 then a.DezimalstellenLager
  end Dezimalstellen
  , p.LagerplatzId, lp.Kurzbezeichnung, lo.IstSperrlager
from abavwMdePalettenBestand p with(readuncommitted)
inner join khkartikel a with(readuncommitted)
	on p.Mandant = a.Mandant
	and p.Artikelnummer = a.Artikelnummer
left join ELBELORVariantenAnzeigeTexte avt with(readuncommitted)
	on p.Mandant = avt.Mandant
	and p.AuspraegungID = avt.AuspraegungID
inner join ELBELORLagerplaetze lp 
	on p.Mandant = lp.Mandant
	and p.lagerplatzid = lp.PlatzID
inner join ELBELORLagerorte lo
	on lp.Mandant = lo.Mandant
	and lp.Lagerkennung = lo.Lagerkennung
where p.Mandant = @manId 
  and p.Artikelnummer = @artikelnummer and p.AuspraegungID = @auspraegungId";

            // The place filter must sit inside the where clause, before the group by that is
            // appended next.
            if (platzId > 0) sql += " and p.LagerplatzID = @platzId";

            // The group by repeats the unit and decimals case expressions because they are not
            // aggregates. A change to either case in the select list needs the same change here.
            sql += @" group by p.Mandant, p.Versandeinheit, p.Belegjahr, p.StID, p.FreigabeStatus, p.Artikelnummer, a.Bezeichnung1, a.Bezeichnung2, a.Matchcode, p.AuspraegungID, avt.AuspraegungText
  , case @mengeart
	when 0 then a.Basismengeneinheit
	when 1 then a.Verkaufsmengeneinheit
	when 2 then isnull(a.VerpackungseinheitVK, a.Verkaufsmengeneinheit)
	when 3 then a.Lagermengeneinheit 
  end
  , case @mengeart 
	when 0 then a.DezimalstellenBasis
	when 1 then a.DezimalstellenVK
	when 2 then a.DezimalstellenVK 
	when 3 then a.DezimalstellenLager
  end
  , p.LagerplatzId, lp.Kurzbezeichnung, lo.IstSperrlager";
            return sql;
        }
    }
}
