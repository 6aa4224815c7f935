/*
 * Stores and reads a per-connection price for production feedback in a temporary table, and writes
 * a lot price into the item variant's calculated or last purchase price. SaveTempPpsData first
 * clears every temporary row of the current connection before inserting one, and
 * GetTempPpsEinzelPreis reads it back by client, connection and feedback handle.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
  public static class ChargeData
  {
    #region TempPPS

    /// <summary>
    /// Gibt den zu übernehmenden Chargenpreis für die aktuelle Rückmeldung zurück
    /// </summary>
    /// <param name="man">aktueller Mandant</param>
    /// <param name="rm">Rückmeldung</param>
    /// <returns>Einzelpreis</returns>
    public static decimal GetTempPpsEinzelPreis(Mandant man, Rueckmeldung rm)
    {
      const string commandText = "SELECT IstEinzelpreis" +
                                 " FROM abatmpChargenPreisPPS " +
                                 " WHERE Mandant = @Mandant" +
                                 " AND ConnectionId = @ConnectionId" +
                                 " AND RueckmeldungId = @RueckmeldungId";

      // The connection id ties the row to the current session, so parallel users do not read each
      // other's prices.
      var param = new { Mandant = (short)man.Id, man.MultiUserServiceMain.ConnectionId, RueckmeldungId = rm.RueckmeldungsHandle };

      return man.MainDevice.ExecuteScalar<decimal>(commandText, param);
    }

    public static void SaveTempPpsData(Mandant man, int rueckmeldungId, decimal einzelpreis)
    {
      try
      {
        // The delete matches only on ConnectionId. This removes every row of this connection
        // across all clients and feedbacks, so this method leaves one row per connection.
        DeleteTempPpsData(man);

        const string commandText = "INSERT INTO abatmpChargenPreisPPS "+
                                   " (ConnectionId, Mandant, RueckmeldungId, IstEinzelpreis) "+
                                   "VALUES (@ConnectionId, @Mandant, @RueckmeldungId, @IstEinzelpreis)";

        var param = new { man.MultiUserServiceMain.ConnectionId, Mandant = (short)man.Id, RueckmeldungId = rueckmeldungId, IstEinzelpreis = einzelpreis };

        man.MainDevice.Execute(commandText, param);
      }
      catch (Exception ex)
      {
        // Errors from the delete are also caught here, because it runs inside this try.
        TraceLog.LogException(ex);
        throw;
      }
    }

    public static void DeleteTempPpsData(Mandant man)
    {
      const string commandText = "DELETE FROM abatmpChargenPreisPPS " +
                                 " WHERE ConnectionId = @ConnectionId";

      // No try block here. When called directly, exceptions reach the caller without being logged.
      var param = new { man.MultiUserServiceMain.ConnectionId };

      man.MainDevice.Execute(commandText, param);
    }
    #endregion
    #region Artikelvariante
    /// <summary>
    /// Updatet den neuen Chargenpreis in die Artikelvariante
    /// </summary>
    /// <param name="man">aktueller Mandant</param>
    /// <param name="artikelnummer"> Artikelnummer des Artikels</param>
    /// <param name="auspraegungid"> Auspraegungid des Artikels</param>
    /// <param name="chargePreis">neuer Preis</param>
    /// <param name="berechnungpreis">Festlegung welcher Preis neu berechnet wird</param>
    public static void UpdateBerechnungPreisElbelorArtikelVarianten(Mandant man, string artikelnummer, int auspraegungid, decimal chargePreis, ChargenkostenEnum.ChargenBerechnungPreis berechnungpreis)
    {
      try
      {
        string commandText = "UPDATE ELBELORArtikelVarianten ";
        // The enum value chooses the column that is updated. Any other value throws before any SQL
        // runs.
        if (berechnungpreis == ChargenkostenEnum.ChargenBerechnungPreis.KalkulatorischerEk)
          commandText += " SET KalkulatorischerEK = @chargePreis";
        else if (berechnungpreis == ChargenkostenEnum.ChargenBerechnungPreis.LetzterEk)
          commandText += " SET LetzterEK = @chargePreis";
        else
        {
          // This throw is inside the try, so it is logged by the catch and rethrown too.
          throw new NotSupportedException(string.Format("Modus der Preisberechnung '{0}' nicht zulässig!", berechnungpreis));
        }
        // Every variant row matching client, item and variant receives the price.
        commandText += " WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID";

        var param = new { Mandant = (short)man.Id, Artikelnummer = artikelnummer, AuspraegungID = auspraegungid, chargePreis };
        
        man.MainDevice.Execute(commandText, param);
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }
    #endregion
  }
}
