/*
 * Reloads the batch entries of a stored stock-location booking from the database and attaches them
 * to the booking's transfer object. ReloadChargenToLagerbuchung reads the booking's batch rows
 * together with batch master data into ChargenEintragTransferRenrozo objects. It turns each into a
 * plain ChargenEintragTransfer via ToChargenEintragTransfer and puts them in a new collection.
 * Nothing changes when the article is not batch-managed or no rows are found.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System.Linq;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Helper
{
  public static class LagerbuchungHelper
  {
    public static void ReloadChargenToLagerbuchung(Mandant mandant, LagerplatzBuchung lagerbuchung)
    {
      // Wenn keine chargenpflichtiger Artikel, dann keine Charge an lagerbuchung übergeben.
      if (!lagerbuchung.ChargenPflichtigkeit) return;

      // The left join keeps a booking's batch row even when no master record matches its batch,
      // article, variant and client; Langtext, Verfallsdatum and ChargeExtern then come back null.
      // The alias ChargeExtern lets the column bind to the property of that name. Rows are sorted
      // by batch, so the collection is built in batch order.
      string sql =
        "Select ELBELORLagerplatzbuchungenChargen.Charge, ELBELORLagerplatzbuchungenChargen.Menge, ELBELORLagerplatzbuchungen.Artikelnummer, ELBELORChargen.Langtext, ELBELORChargen.Verfallsdatum, ELBELORChargen.USER_ChargeExtern AS ChargeExtern " +
        " From ELBELORLagerplatzbuchungen " +
        " Inner Join ELBELORLagerplatzbuchungenChargen " +
        " On ELBELORLagerplatzbuchungen.BuchungsID = ELBELORLagerplatzbuchungenChargen.BuchungsID " +
        " And ELBELORLagerplatzbuchungen.Mandant = ELBELORLagerplatzbuchungenChargen.Mandant " +
        " Left Join ELBELORChargen " +
        " On ELBELORChargen.Charge = ELBELORLagerplatzbuchungenChargen.Charge " +
        " And ELBELORChargen.Mandant = ELBELORLagerplatzbuchungenChargen.Mandant " +
        " And ELBELORLagerplatzbuchungen.Artikelnummer = ELBELORChargen.Artikel " +
        " And ELBELORLagerplatzbuchungen.AuspraegungID = ELBELORChargen.AuspraegungID " +
        " And ELBELORLagerplatzbuchungen.Mandant = ELBELORChargen.Mandant " +
        " WHERE ELBELORLagerplatzbuchungen.Mandant = @Mandant And ELBELORLagerplatzbuchungen.BuchungsID = @BuchungsHandle order by ELBELORLagerplatzbuchungenChargen.Charge ";

      var items = GenericDeviceDapper.Query<ChargenEintragTransferRenrozo>(mandant.MainDevice, sql, new
      {
        Mandant = mandant.Id,
        BuchungsHandle = lagerbuchung.BuchungsHandle
      });

      // Returning here leaves any collection already on the transfer object untouched; only a
      // non-empty result replaces it.
      if (!items.Any()) return;

      // A fresh collection is assigned, so entries held before are dropped rather than added to.
      lagerbuchung.DataServiceLagerplatzbuchungTransfer.ChargenEintragTransferCollection =
          new ChargenEintragTransferCollection();

      items.ForEach(item =>
          lagerbuchung.DataServiceLagerplatzbuchungTransfer.ChargenEintragTransferCollection.Add(item.ToChargenEintragTransfer()));
    }
  }
}
