/*
 * Reads and resets pallet data for one shipping unit and year. One query lists the child pallets.
 * A reader returns the pallet's processing and applicator messages side by side. A reset clears
 * those messages in both the pallet table and the applicator table. The reader and the reset use
 * the same year rule for applicator rows, so the messages the reader shows are the ones the reset
 * clears.
 */
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Data
{
  public static class PalettenData
  {
    /// <summary>
    /// Child pallets are the rows whose VaterVersandeinheit/VaterBelegjahr point at the given unit.
    /// </summary>
    public static IEnumerable<VersandeinheitChildPalettenItem> GetVersandeinheitChildPaletten(Mandant man, long versandeinheit, short belegjahr)
    {
      string sql = @"SELECT abaPaletten.Versandeinheit, abaPaletten.Belegjahr";
      sql += @", abaPaletten.VersandeinheitFormatiert, abaPaletten.PalIDFormatiert AS PalIdFormatiert";
      sql += @", abaPaletten.Herstellungsdatum, abaPaletten.ProdAuftragNr";

      sql += @" FROM abaPaletten WITH (ReadUncommitted)";

      sql += @" WHERE abaPaletten.Mandant = @Mandant";
      sql += @" AND abaPaletten.VaterVersandeinheit = @Versandeinheit";
      sql += @" AND abaPaletten.VaterBelegjahr = @Belegjahr";

      var dynParameters = new
      {
        Mandant = man.Id,
        Versandeinheit = versandeinheit,
        Belegjahr = belegjahr
      };

      var items = man.MainDevice.Query<VersandeinheitChildPalettenItem>(sql, dynParameters).ToList();

      return items;
    }

    /// <summary>
    /// Returns a single reader over the message columns, built with explicitly typed parameters,
    /// and leaves the reading to the caller.
    /// </summary>
    public static IGenericReader GetVersandeinheitVerarbeitungMeldungenReader(Mandant man, long versandeinheit, short belegjahr)
    {
      string sql = @"SELECT abaPaletten.IstScanVerarbeitetFehler, abaPaletten.ScanVerarbeitetMeldung";
      sql += @", abaPaletten.IstVerarbeitet2FertigmeldungFehler, abaPaletten.Verarbeitet2FertigmeldungMeldung";
      sql += @", abaPalEtiApplikatorPaletten.IstFehler AS IstApplikatorFehler, abaPalEtiApplikatorPaletten.Meldungen AS ApplikatorMeldungen";

      sql += @" FROM abaPaletten WITH (ReadUncommitted)";
      // The FULL OUTER JOIN keeps applicator rows that have no pallet row. The join matches on
      // Versandeinheit and year (NULL or 0 matches any year), the same year rule as the delete.
      sql += @" FULL OUTER JOIN abaPalEtiApplikatorPaletten WITH (ReadUncommitted)";
      sql += @"  ON abaPalEtiApplikatorPaletten.Versandeinheit = abaPaletten.Versandeinheit";
      sql += @"  AND (abaPalEtiApplikatorPaletten.Belegjahr = abaPaletten.Belegjahr OR ISNULL(abaPalEtiApplikatorPaletten.Belegjahr, 0) = 0)";

      // The first branch matches a pallet row of this client. The second branch covers applicator
      // rows with no pallet row, where the outer join leaves abaPaletten.Versandeinheit NULL. That
      // branch does not filter on client.
      sql += @" WHERE (abaPaletten.Mandant = @Mandant AND abaPaletten.Versandeinheit = @Versandeinheit AND abaPaletten.Belegjahr = @Belegjahr)";
      sql += @" OR (abaPaletten.Versandeinheit IS NULL AND abaPalEtiApplikatorPaletten.Versandeinheit = @Versandeinheit AND (abaPalEtiApplikatorPaletten.Belegjahr = @Belegjahr OR ISNULL(abaPalEtiApplikatorPaletten.Belegjahr, 0) = 0))";

      IGenericCommand comm = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql);
      comm.AppendInParameter("Mandant", typeof(short), man.Id);
      comm.AppendInParameter("Versandeinheit", typeof(long), versandeinheit);
      comm.AppendInParameter("Belegjahr", typeof(short), belegjahr);

      return comm.ExecuteReader();
    }

    /// <summary>
    /// Returns the total number of rows changed by the two UPDATEs. For example, one pallet row
    /// with a scan error plus one applicator row with messages gives 2.
    /// </summary>
    public static int DeleteVersandeinheitVerarbeitungMeldungen(Mandant man, long versandeinheit, short belegjahr)
    {
      int recs = 0;

      // Only rows that still carry an error flag or a message are updated. The count therefore
      // excludes rows that were already clear, and the editor and time stamp are written only on
      // changed rows.
      string sql = @"UPDATE abaPaletten " +
                   @" SET IstScanVerarbeitetFehler = 0, ScanVerarbeitetMeldung = NULL" +
                   @", IstVerarbeitet2FertigmeldungFehler = 0, Verarbeitet2FertigmeldungMeldung = NULL" +
                   @", StatusBearbeiter = @Bearbeiter, StatusDatum = @Datum" +
                   @" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr" +
                   @" AND ((IstScanVerarbeitetFehler != 0 OR ScanVerarbeitetMeldung IS NOT NULL)" +
                   @"   OR (IstVerarbeitet2FertigmeldungFehler != 0 OR Verarbeitet2FertigmeldungMeldung IS NOT NULL))";

      IGenericCommand comm = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql);
      comm.AppendInParameter("Mandant", typeof(short), man.Id);
      comm.AppendInParameter("Versandeinheit", typeof(long), versandeinheit);
      comm.AppendInParameter("Belegjahr", typeof(short), belegjahr);
      comm.AppendInParameter("Bearbeiter", typeof(string), man.Benutzer.Name);
      comm.AppendInParameter("Datum", typeof(System.DateTime), System.DateTime.Now);

      recs += comm.ExecuteNonQuery();

      // Applicator rows are matched by shipping unit without a client filter. The year rule is the
      // same as the reader's, so a NULL or 0 year is cleared whatever year is passed.
      sql = @"UPDATE abaPalEtiApplikatorPaletten" +
            @" SET IstFehler = 0, Meldungen = NULL" +
            @" WHERE Versandeinheit = @Versandeinheit AND (Belegjahr = @Belegjahr OR ISNULL(Belegjahr, 0) = 0)" +
            @" AND (IstFehler != 0 OR Meldungen IS NOT NULL)";

      comm = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql);
      comm.AppendInParameter("Versandeinheit", typeof(long), versandeinheit);
      comm.AppendInParameter("Belegjahr", typeof(short), belegjahr);

      recs += comm.ExecuteNonQuery();

      return recs;
    }
  }
}
