/*
 * Loads a pallet by Versandeinheit together with all nested child pallets and builds an object
 * tree from six result sets: pallets, load carriers, positions, batches, serial numbers and
 * scanned positions. Get fetches every row in one batch, from a stored procedure or, on SQLite, a
 * text script. It then resolves storage places, attaches carriers and positions to each pallet,
 * links children to parents recursively and finally attaches article data. Positions nest by
 * ReferenzStID, and scanned quantities are merged into the position with the same Versandeinheit,
 * Belegjahr and StID.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data;

public static class PaletteData
{
  /// <summary>
  /// Folds each matching scanned row into the position's current quantity one at a time, rewriting
  /// it after each merge; a null list leaves the position unchanged.
  /// </summary>
  static void DistributeGescanntePositionen(PalettenPosItem palPos, IEnumerable<GescanntePositionItem> positions)
  {
    if (positions == null)
      return;

    foreach (var po in positions.Where(a => a.Versandeinheit == palPos.Versandeinheit && a.Belegjahr == palPos.Belegjahr && a.StID == palPos.StID))
    {
      var pe = palPos.ToMenge();
      pe.Merge(po.ToMengePosition());
      palPos.SetMenge(pe);
    }
  }

  static void DistributeSubPaletten(PalettenItem pal, IEnumerable<PalettenItem> paletten)
  {
    // Children are pallets whose parent keys point at this one; a row naming itself as parent is
    // excluded, so a self-reference does not recurse. Each child is filled the same way, building
    // the whole subtree from the flat list.
    pal.ChildPaletten = paletten.Where(a => a.VaterVersandeinheit == pal.Versandeinheit && a.VaterBelegjahr == pal.Belegjahr && a.Versandeinheit != a.VaterVersandeinheit).ToList();
    foreach (var item in pal.ChildPaletten)
    {
      DistributeSubPaletten(item, paletten);
    }
  }

  static string GetSqliteSelect()
  {
    // The recursive CTE gathers the requested pallet and every descendant into a temp table, then
    // six selects join it in the order Get reads the result sets. A null or zero @Belegjahr
    // matches the root in any year. The table is dropped first in case one is left on the
    // connection.
    return " DROP TABLE if exists _paletten; " +
      "CREATE TEMP TABLE _paletten(Mandant INTEGER, Versandeinheit INTEGER, Belegjahr INTEGER, LagerplatzID INTEGER); " +
      "with RECURSIVE cte(Mandant, Versandeinheit, Belegjahr, LagerplatzID) as ( " +
      "select Mandant, Versandeinheit, Belegjahr, LagerplatzID from abaPaletten where Mandant = @Mandant and Versandeinheit = @Versandeinheit and (Belegjahr = @Belegjahr or ifnull(@Belegjahr, 0) = 0) " +
      "union all " +
      "select p.Mandant, p.Versandeinheit, p.Belegjahr, p.LagerplatzID from abaPaletten p inner join cte on p.Mandant = cte.Mandant and p.VaterVersandeinheit = cte.Versandeinheit and p.VaterBelegjahr = cte.Belegjahr " +
      ") " +
      "insert into _paletten(Mandant, Versandeinheit, Belegjahr, LagerplatzID) " +
      "select Mandant, Versandeinheit, Belegjahr, LagerplatzID from cte; " +

      "select * from abaPaletten p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr; " +
      "select * from abaPalettenLadungstraeger p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr; " +
      "select * from abaPalettenPos p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr; " +
      "select * from abaPalettenPosChargen p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr; " +
      "select * from abaPalettenPosSerienNr p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr; " +
      "select * from abaTmpMDEGescanntePositionen p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr; " +

      "DROP TABLE _paletten;";
  }

  public static IEnumerable<PalettenItem> Get(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short? belegJahr = null)
  {
    // Pallet and storage-place field definitions are fetched before the query so the readers can
    // map those extra columns.
    var ufP = UserDefinedFieldsProvider.Get(conn, trans, new PalettenItem().UserDefinedFieldsClassName);
    // Positions are read with their own user-defined field definitions.
    var ufPos = UserDefinedFieldsProvider.Get(conn, trans, new PalettenPosItem().UserDefinedFieldsClassName);
    var ufL = UserDefinedFieldsProvider.Get(conn, trans, new LagerplaetzeItem().UserDefinedFieldsClassName);

    string proc = "abaProcMdeGetPalette";
    var ct = CommandType.StoredProcedure;
    // SQLite gets the equivalent script as plain text instead of the stored procedure.
    if (conn.DBEngine() == DatabaseEngine.Sqlite)
    {
      proc = GetSqliteSelect();
      ct = CommandType.Text;
    }
    var palettes = new List<PalettenItem>();

    List<LagerplaetzeItem> lagerPlaetze;
    List<PalettenLadungstraegerItem> palLads;
    List<PalettenPosItem> palPositionen;
    List<PalettenPosChargenItem> palPosChargen;
    List<PalettenPosSerienNrItem> palSerien;
    List<GescanntePositionItem> gescanntePositons;
    using (var reader = conn.ExecuteReader(proc,
          new { Mandant = manId, Versandeinheit = versandeinheit, Belegjahr = belegJahr },
          transaction: trans,
          commandType: ct))
    {
      // The reads must follow the result-set order of the procedure or script; each NextResult
      // advances to the next set.
      palettes = reader.ReadWithUserFields<PalettenItem>(ufP).ToList();
      reader.NextResult();
      palLads = reader.Parse<PalettenLadungstraegerItem>().ToList();
      reader.NextResult();
      palPositionen = reader.ReadWithUserFields<PalettenPosItem>(ufPos).ToList();
      reader.NextResult();
      palPosChargen = reader.Parse<PalettenPosChargenItem>().ToList();
      reader.NextResult();
      palSerien = reader.Parse<PalettenPosSerienNrItem>().ToList();
      reader.NextResult();
      gescanntePositons = reader.Parse<GescanntePositionItem>().ToList();
      reader.NextResult();
    }

    lagerPlaetze = new();
    // Pallets without a storage place (0) are skipped; any place that can't be found aborts the
    // whole load with an ArgumentException.
    foreach (var item in palettes.Select(a => a.LagerplatzID ?? 0).Where(id => id != 0).Distinct())
    {
      var lp = LagerplatzData.Get(conn, trans, manId, item);
      if (lp is null)
        throw new ArgumentException($"Palette.Lagerplatz = {item}");

      lagerPlaetze.Add(lp);
    }

    // Every loaded pallet, children included, gets its storage place, carriers and positions
    // before the tree is linked.
    foreach (var pal in palettes)
    {
      pal.LagerPlatz = lagerPlaetze.FirstOrDefault(a => pal.LagerplatzID.GetValueOrDefault() == a.PlatzID);
      pal.Ladungstraegern = palLads.Where(a => a.Versandeinheit == pal.Versandeinheit && a.BelegJahr == pal.Belegjahr).ToList();
      DistributePositionen(pal, palPositionen, palPosChargen, palSerien, gescanntePositons);
    }

    // Only pallets with the requested Versandeinheit are roots; with belegJahr unset there can be
    // several, one per year. The result is a deferred filter over the loaded list.
    var res = palettes.Where(a => a.Versandeinheit == versandeinheit);
    if (res.Any())
    {
      foreach (var item in res)
      {
        DistributeSubPaletten(item, palettes);
      }

      // Articles are resolved for the positions of all loaded pallets, but only when a root
      // exists; otherwise positions keep no article.
      DistributeArtikeln(conn, trans, palPositionen);
    }

    return res;
  }

  static void DistributeSubPositionen(PalettenPosItem palPos, IEnumerable<PalettenPosItem> positionen, IEnumerable<PalettenPosChargenItem> chargen, IEnumerable<PalettenPosSerienNrItem> serien, IEnumerable<GescanntePositionItem> gescanntePositions)
  {
    // Sub-positions on the same pallet whose ReferenzStID equals this StID are attached; each gets
    // its batches and serials and is expanded recursively before this position's scanned rows are
    // merged.
    palPos.SubPositionen.AddRange(positionen.Where(p => p.Versandeinheit == palPos.Versandeinheit && p.Belegjahr == palPos.Belegjahr &&
      p.ReferenzStID == palPos.StID));

    palPos.SubPositionen.ForEach(p =>
    {
      p.Chargen.AddRange(chargen.Where(c => c.Versandeinheit == p.Versandeinheit && c.Belegjahr == p.Belegjahr && c.StID == p.StID));
      p.Serien.AddRange(serien.Where(c => c.Versandeinheit == p.Versandeinheit && c.Belegjahr == p.Belegjahr && c.StID == p.StID));
      DistributeSubPositionen(p, positionen, chargen, serien, gescanntePositions);
    });
    DistributeGescanntePositionen(palPos, gescanntePositions);
  }

  internal static void DistributePositionen(PalettenItem pal, IEnumerable<PalettenPosItem> positionen, IEnumerable<PalettenPosChargenItem> chargen, IEnumerable<PalettenPosSerienNrItem> serien, IEnumerable<GescanntePositionItem> gescanntePositions)
  {
    // A pallet that already has positions is left as is, so a second call adds nothing.
    if (pal.Positionen.Any())
      return;

    // Top-level positions have no ReferenzStID: null and 0 both count.
    pal.Positionen.AddRange(positionen.Where(p => p.Versandeinheit == pal.Versandeinheit && p.Belegjahr == pal.Belegjahr &&
      p.ReferenzStID.GetValueOrDefault() == 0));

    pal.Positionen.ForEach(p =>
    {
      p.Chargen.AddRange(chargen.Where(c => c.Versandeinheit == p.Versandeinheit && c.Belegjahr == p.Belegjahr && c.StID == p.StID));
      p.Serien.AddRange(serien.Where(c => c.Versandeinheit == p.Versandeinheit && c.Belegjahr == p.Belegjahr && c.StID == p.StID));
      DistributeSubPositionen(p, positionen, chargen, serien, gescanntePositions);
    });
  }

  internal static void DistributeArtikeln(IDbConnection conn, IDbTransaction trans, IEnumerable<PalettenPosItem> positions)
  {
    // All distinct article numbers go into one lookup, using the first position's Mandant for
    // every position. Matching is case-insensitive, and an unmatched position gets null.
    if (positions.Any() == false)
      return;
    var artNrs = positions.Select(p => p.Artikelnummer).Distinct().ToArray();
    var arts = ArtikelData.Get(conn, trans, positions.First().Mandant, artNrs);
    foreach (var palPos in positions)
    {
      palPos.ArtikelItem = arts.FirstOrDefault(a => a.Artikelnummer.ToLower() == palPos.Artikelnummer.ToLower());
    }
  }

  public static belnetor.Mde.Next.Data.SperrgrundItem GetPaletteSperrgrund(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegJahr)
  {
    // Picks the newest entry by GesperrtDatum; its Bezeichnung is kept only while IstGesperrt is
    // -1, otherwise null. The readuncommitted hint reads without waiting on locks, and no row
    // yields null.
    var sql = "select Sperrgrund, case when IstGesperrt = -1 then Bezeichnung else null end Bezeichnung from abaPalettenSperrgruende with (readuncommitted) where Mandant = @manId and Versandeinheit = @versandeinheit and Belegjahr = @belegJahr order by GesperrtDatum desc";

    return conn.QueryFirstOrDefault<belnetor.Mde.Next.Data.SperrgrundItem>(sql,
      new { manId, versandeinheit, belegJahr }, transaction: trans);
  }
}
