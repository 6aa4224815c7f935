/*
 * Lists the picking (Kommissionierung) links of one shipping unit in one direction, read from
 * abaKommissionierungPalettenPos. A flag picks the inbound or outbound query. Both queries map
 * into VersandeinheitKommissionierungInOutItem, and each returned item is stamped with the
 * direction it was loaded for.
 */
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Data
{
  public static class KommissionierungData
  {
    /// <summary>
    /// When kommissionierungIn is true, the result holds rows whose target is the given unit. When
    /// it is false, it holds rows whose source is the given unit.
    /// </summary>
    public static IEnumerable<VersandeinheitKommissionierungInOutItem> GetVersandeinheitKommissionierungInOut(Mandant man, bool kommissionierungIn, long versandeinheit, short belegjahr)
    {
      string recordSource;

      if (kommissionierungIn)
        recordSource = GetRecordSourceKommissionierungIn();
      else
        recordSource = GetRecordSourceKommissionierungOut();

      var dynParameters = new
      {
        Mandant = man.Id,
        Versandeinheit = versandeinheit,
        Belegjahr = belegjahr
      };

      var items = man.MainDevice.Query<VersandeinheitKommissionierungInOutItem>(recordSource, dynParameters).ToList();

      if (items.Any())
        items.ForEach(p =>
        {
          // The direction is not a database column, so it is set on each item after the query.
          p.IstKommissionierungIn = kommissionierungIn;
        });

      return items;
    }

    private static string GetRecordSourceKommissionierungIn()
    {
      // For inbound rows, the given unit is the target. Its columns are aliased with the _OUT
      // suffix, and the source columns take the plain Versandeinheit/Belegjahr/StID names, so the
      // item's main fields describe the other pallet.
      string sql = @"SELECT out_kbp.Mandant, out_kbp.RecordId, out_kbp.Datum";
      sql += @", out_kbp.Versandeinheit AS Versandeinheit_OUT, out_kbp.Belegjahr AS Belegjahr_OUT, out_kbp.StID AS StID_OUT";
      sql += @", out_kbp.SourceVersandeinheit AS Versandeinheit, out_kbp.SourceBelegjahr AS Belegjahr, out_kbp.SourceStID AS StID";
      sql += @", out_kbp.Artikelnummer, out_kbp.AuspraegungID, out_kbp.Menge, out_kbp.Mengeneinheit";
      sql += @", abaPaletten.VersandeinheitFormatiert AS VersandeinheitFormatiert";
      sql += @", abaPalettenPos.Bezeichnung1, abaPalettenPos.Bezeichnung2";

      sql += @" FROM abaKommissionierungPalettenPos out_kbp WITH (ReadUncommitted)";
      sql += @" LEFT JOIN abaPaletten WITH (ReadUncommitted)";
      // The LEFT JOINs look up the formatted number and position texts of the source pallet. A
      // link row with no matching pallet is still returned, with those columns NULL.
      sql += @"  ON abaPaletten.Versandeinheit = out_kbp.SourceVersandeinheit AND abaPaletten.Belegjahr = out_kbp.SourceBelegjahr AND abaPaletten.Mandant = out_kbp.Mandant";
      sql += @" LEFT JOIN abaPalettenPos WITH (ReadUncommitted)";
      sql += @"  ON abaPalettenPos.Versandeinheit = out_kbp.SourceVersandeinheit AND abaPalettenPos.Belegjahr = out_kbp.SourceBelegjahr AND abaPalettenPos.StID = out_kbp.SourceStID AND abaPalettenPos.Mandant = out_kbp.Mandant";

      // The filter is on the target columns, matching the given unit and year.
      sql += @" WHERE out_kbp.Mandant = @Mandant";
      sql += @" AND out_kbp.Versandeinheit = @Versandeinheit";
      sql += @" AND out_kbp.Belegjahr = @Belegjahr";

      return sql;
    }
    private static string GetRecordSourceKommissionierungOut()
    {
      string sql = @"SELECT out_kbp.Mandant, out_kbp.RecordId, out_kbp.Datum";
      // For outbound rows, the mirror mapping applies. The given unit is the source, with the _IN
      // suffix, and the plain names hold the target pallet.
      sql += @", out_kbp.Versandeinheit AS Versandeinheit, out_kbp.Belegjahr AS Belegjahr, out_kbp.StID AS StID";
      sql += @", out_kbp.SourceVersandeinheit AS Versandeinheit_IN, out_kbp.SourceBelegjahr Belegjahr_IN, out_kbp.SourceStID AS StID_IN";
      sql += @", out_kbp.Artikelnummer, out_kbp.AuspraegungID, out_kbp.Menge, out_kbp.Mengeneinheit";
      sql += @", abaPaletten.VersandeinheitFormatiert AS VersandeinheitFormatiert";
      sql += @", abaPalettenPos.Bezeichnung1, abaPalettenPos.Bezeichnung2";

      sql += @" FROM abaKommissionierungPalettenPos out_kbp WITH (ReadUncommitted)";
      sql += @" LEFT JOIN abaPaletten WITH (ReadUncommitted)";
      // Descriptions here come from the target pallet, again through LEFT JOINs.
      sql += @"  ON abaPaletten.Versandeinheit = out_kbp.Versandeinheit AND abaPaletten.Belegjahr = out_kbp.Belegjahr AND abaPaletten.Mandant = out_kbp.Mandant";
      sql += @" LEFT JOIN abaPalettenPos WITH (ReadUncommitted)";
      sql += @"  ON abaPalettenPos.Versandeinheit = out_kbp.Versandeinheit AND abaPalettenPos.Belegjahr = out_kbp.Belegjahr AND abaPalettenPos.StID = out_kbp.StID AND abaPalettenPos.Mandant = out_kbp.Mandant";

      sql += @" WHERE out_kbp.Mandant = @Mandant";
      // The filter is on the source columns.
      sql += @" AND out_kbp.SourceVersandeinheit = @Versandeinheit";
      sql += @" AND out_kbp.SourceBelegjahr = @Belegjahr";

      return sql;
    }
  }
}
