/*
 * Loads the purchase or sales document positions that reference one shipping unit (Versandeinheit)
 * in one year and returns them as VersandeinheitReferenzenEkVkItem objects. The capture type picks
 * one of two SQL builders, whose queries differ only in their EK and VK tables. The rows are then
 * read through the client's main device, and each item gets a formatted document number and a
 * purchase flag. All tables are read with the ReadUncommitted hint, so the query does not wait on
 * row locks.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Data
{
  public static class AbfBelegeData
  {
    /// <summary>
    /// Only Eingangslieferungen selects the EK query; every other capture type falls through to the
    /// VK query. The client, shipping unit and year become the SQL parameters.
    /// </summary>
    public static IEnumerable<VersandeinheitReferenzenEkVkItem> GetVersandeinheitReferenzenEkVk(Mandant man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart erfassungsart, long versandeinheit, short belegjahr)
    {
      string recordSource = erfassungsart == Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Eingangslieferungen ? GetRecordSourceReferenzenEk() : GetRecordSourceReferenzenVk();

      var dynParameters = new
      {
        Mandant = man.Id,
        Versandeinheit = versandeinheit,
        BelegJahr = belegjahr
      };

      // The anonymous object's property names bind to @Mandant, @Versandeinheit and @BelegJahr in
      // the chosen SQL. Both builders use these names.
      var items = man.MainDevice.Query<VersandeinheitReferenzenEkVkItem>(recordSource, dynParameters).ToList();

      if (items.Any())
        items.ForEach(p =>
        {
          // The year and number are copied into locals because FormatBelegnummer takes them by
          // ref. Any change it makes then stays in the locals and does not reach the item.
          short bj = p.Belegjahr;
          int bn = p.Belegnummer.ToInt32();
          if (erfassungsart == Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Eingangslieferungen)
          {
            // Purchase documents are formatted by the EK formatter, which takes plain values, and
            // the item is marked as a purchase.
            p.BelegnummerFormatiert = man.WawiMethods.FormatBelegnummerEK(bj, bn);
            p.IstEinkauf = true;
          }
          else
          {
            p.BelegnummerFormatiert = man.WawiMethods.FormatBelegnummer(ref bj, ref bn);
            p.IstEinkauf = false;
          }
        });
      return items;
    }

    /// <summary>
    /// Builds the purchase-side query. Document header, position, pallet and pallet position are
    /// chained by inner joins on client plus ids, so a row appears only when all four exist.
    /// DISTINCT removes rows that repeat across all selected columns.
    /// </summary>
    private static string GetRecordSourceReferenzenEk()
    {
      string sql = @"SELECT DISTINCT KHKEKBelege.Belegjahr, KHKEKBelege.BelID, KHKEKBelege.Belegnummer, KHKEKBelege.Periode, KHKEKBelege.Belegart";
      sql += @", KHKEKBelege.Belegdatum, KHKEKBelege.A0Empfaenger, KHKEKBelege.A0Matchcode";
      sql += @", KHKEKBelegePositionen.BelPosID, KHKEKBelegePositionen.Position";
      sql += @", abaEKPaletten.Versandeinheit, abaEKPaletten.Belegjahr AS VersandeinheitBelegjahr";
      sql += @", abaEKPalettenPos.Menge, abaEKPalettenPos.Mengeneinheit";
      // MengeArt 0 takes the base decimal places and 1 takes the EK decimal places. With no ELSE
      // branch, any other MengeArt value gives NULL for MengeNks.
      sql += @", CASE KHKEKBelegePositionen.MengeArt WHEN 0 THEN KHKEKBelegePositionen.MengeBasisNKS WHEN 1 THEN KHKEKBelegePositionen.MengeEKNKS END MengeNks";

      sql += @" FROM KHKEKBelege WITH (ReadUncommitted)";

      sql += @" INNER JOIN KHKEKBelegePositionen WITH (ReadUncommitted)";
      sql += @"  ON KHKEKBelegePositionen.BelID = KHKEKBelege.BelID AND KHKEKBelegePositionen.Mandant = KHKEKBelege.Mandant";

      sql += @" INNER JOIN abaEKPaletten WITH (ReadUncommitted)";
      sql += @"  ON abaEKPaletten.Mandant = KHKEKBelegePositionen.Mandant AND abaEKPaletten.BelId = KHKEKBelegePositionen.BelId AND abaEKPaletten.BelPosId = KHKEKBelegePositionen.BelPosId";

      sql += @" INNER JOIN abaEKPalettenPos WITH (ReadUncommitted)";
      sql += @"  ON abaEKPalettenPos.Mandant = abaEKPaletten.Mandant AND abaEKPalettenPos.Versandeinheit = abaEKPaletten.Versandeinheit AND abaEKPalettenPos.Belegjahr = abaEKPaletten.Belegjahr";

      sql += @" WHERE abaEKPaletten.Mandant = @Mandant";
      sql += @" AND abaEKPaletten.Versandeinheit = @Versandeinheit";
      sql += @" AND abaEKPaletten.BelegJahr = @BelegJahr";

      // These three filters are fixed literals formatted straight into the SQL text and are not
      // parameters. The same values appear in the VK query.
      sql += string.Format(" AND KHKEKBelege.SaveStatus = {0}", 2);
      sql += string.Format(" AND KHKEKBelegePositionen.PosType = {0}", 1);
      sql += string.Format(" AND KHKEKBelegePositionen.SaveStatus = {0}", 2);

      return sql;
    }

    /// <summary>
    /// Builds the sales-side query on the VK tables, with the same columns, join chain and filters
    /// as the purchase query.
    /// </summary>
    private static string GetRecordSourceReferenzenVk()
    {
      string sql = @"SELECT DISTINCT KHKVKBelege.Belegjahr, KHKVKBelege.BelID, KHKVKBelege.Belegnummer, KHKVKBelege.Periode, KHKVKBelege.Belegart";
      sql += @", KHKVKBelege.Belegdatum, KHKVKBelege.A0Empfaenger, KHKVKBelege.A0Matchcode";
      sql += @", KHKVKBelegePositionen.BelPosID, KHKVKBelegePositionen.Position";
      sql += @", abaVKPaletten.Versandeinheit, abaVKPaletten.Belegjahr AS VersandeinheitBelegjahr";
      sql += @", abaVKPalettenPos.Menge, abaVKPalettenPos.Mengeneinheit";
      // Unlike the purchase CASE, this one also maps MengeArt 2 to the VP decimal places. Values
      // outside 0 to 2 give NULL.
      sql += @", CASE KHKVKBelegePositionen.MengeArt WHEN 0 THEN KHKVKBelegePositionen.MengeBasisNKS WHEN 1 THEN KHKVKBelegePositionen.MengeVKNKS WHEN 2 THEN KHKVKBelegePositionen.MengeVPNKS END MengeNks";

      sql += @" FROM KHKVKBelege WITH (ReadUncommitted)";

      sql += @" INNER JOIN KHKVKBelegePositionen WITH (ReadUncommitted)";
      sql += @"  ON KHKVKBelegePositionen.BelID = KHKVKBelege.BelID AND KHKVKBelegePositionen.Mandant = KHKVKBelege.Mandant";

      sql += @" INNER JOIN abaVKPaletten WITH (ReadUncommitted)";
      sql += @"  ON abaVKPaletten.Mandant = KHKVKBelegePositionen.Mandant AND abaVKPaletten.BelId = KHKVKBelegePositionen.BelId AND abaVKPaletten.BelPosId = KHKVKBelegePositionen.BelPosId";

      sql += @" INNER JOIN abaVKPalettenPos WITH (ReadUncommitted)";
      sql += @"  ON abaVKPalettenPos.Mandant = abaVKPaletten.Mandant AND abaVKPalettenPos.Versandeinheit = abaVKPaletten.Versandeinheit AND abaVKPalettenPos.Belegjahr = abaVKPaletten.Belegjahr";

      sql += @" WHERE abaVKPaletten.Mandant = @Mandant";
      sql += @" AND abaVKPaletten.Versandeinheit = @Versandeinheit";
      sql += @" AND abaVKPaletten.BelegJahr = @BelegJahr";

      sql += string.Format(" AND KHKVKBelege.SaveStatus = {0}", 2);
      sql += string.Format(" AND KHKVKBelegePositionen.PosType = {0}", 1);
      sql += string.Format(" AND KHKVKBelegePositionen.SaveStatus = {0}", 2);

      return sql;
    }
  }
}
