/*
 * Runs a supplier rating over batch analysis data in a work table and writes the result back to
 * supplier accounts. LiefBewertungManager.Execute calls, in order, Delete to clear earlier rows,
 * ExecuteBewertung to have a stored procedure fill them using the filter in LiefBewertungKeyItem,
 * RefreshBewertung to copy an ABC rating onto each matching account and SaveTracking to store
 * today's rating per account. Work rows are keyed by client (Mandant) and ConnId, the connection
 * id of the multi-user service, which keeps one connection's rows apart from another's. Get reads
 * those rows back; ResetBewertung clears account ratings and RefreshBelegIgnoreStatus flags one
 * purchase document.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.LiefBewertung
{
  /// <summary>
  /// One row of tdalnoViaAnalysenLieferantenBewertung as read by select *; columns bind to
  /// properties by name, so a column without a matching property is skipped and a property without
  /// a column keeps its default. The ABC string columns are the ones RefreshBewertung and
  /// SaveTracking copy.
  /// </summary>
  public class LiefBewertungChargenAnaItem
  {
    public int ID { get; set; }
    public int? ConnId { get; set; }
    public short Mandant { get; set; }
    public string A0Empfaenger { get; set; }
    public string A0Matchcode { get; set; }
    public int BelID { get; set; }
    public string Belegkennzeichen { get; set; }
    public string Belegart { get; set; }
    public short? Belegjahr { get; set; }
    public int? Belegnummer { get; set; }
    public DateTime? Belegdatum { get; set; }
    public string Artikelnummer { get; set; }
    public int AuspraegungID { get; set; }
    public string ArtikelBezeichnung1 { get; set; }
    public string Charge { get; set; }
    public string abaArtikelCharge { get; set; }
    public DateTime? Verfallsdatum { get; set; }
    public string AnalysenReferenz { get; set; }
    public string AnalysenReferenzBezeichnung { get; set; }
    public int MerkmalID { get; set; }
    public string MerkmalBezeichnung { get; set; }
    public int? MerkmalGruppe { get; set; }
    public string GruppeBezeichnung { get; set; }
    public short? IstAusserToleranz { get; set; }
    public decimal? Bewertung { get; set; }
    public string ME { get; set; }
    public decimal? BewStufeA { get; set; }
    public decimal? BewStufeB { get; set; }
    public decimal? BewStufeC { get; set; }
    public short? BewModus { get; set; }
    public int? AnzahlBelegChargen { get; set; }
    public int? AnzahlBelegeGesamt { get; set; }
    public int? AnzahlChargenGesamt { get; set; }
    public int? AnzahlLieferantBelege { get; set; }
    public int? AnzahlLieferantChargen { get; set; }
    public decimal? SumBewertungPktLieferant { get; set; }
    public decimal? SumBewertungPktLieferantMin { get; set; }
    public decimal? SumBewertungPktLieferantMax { get; set; }
    public decimal? SumBewertungPktLieferantAvg { get; set; }
    public decimal? BewertungLieferantNachBelegen { get; set; }
    public decimal? BewertungLieferantNachBelegenMin { get; set; }
    public decimal? BewertungLieferantNachBelegenMax { get; set; }
    public decimal? BewertungLieferantNachBelegenAvg { get; set; }
    public decimal? BewertungLieferantNachChargen { get; set; }
    public decimal? BewertungLieferantNachChargenMin { get; set; }
    public decimal? BewertungLieferantNachChargenMax { get; set; }
    public decimal? BewertungLieferantNachChargenAvg { get; set; }
    public string BewertungABCLieferantNachBelegen { get; set; }
    public string BewertungABCLieferantNachBelegenMin { get; set; }
    public string BewertungABCLieferantNachBelegenMax { get; set; }
    public string BewertungABCLieferantNachBelegenAvg { get; set; }
    public string BewertungABCLieferantNachChargen { get; set; }
    public string BewertungABCLieferantNachChargenMin { get; set; }
    public string BewertungABCLieferantNachChargenMax { get; set; }
    public string BewertungABCLieferantNachChargenAvg { get; set; }
  }

  public static class LiefBewertungData
  {
    /// <summary>
    /// Returns whatever the last ExecuteBewertung left for this client and connection; the result
    /// is empty if nothing has run since the last Delete.
    /// </summary>
    public static IEnumerable<LiefBewertungChargenAnaItem> Get(Mandant mandant, int connectionId)
    {
      var sql = "select * from tdalnoViaAnalysenLieferantenBewertung where Mandant = @Mandant and ConnId = @connectionId";

      var liefBewertung = GenericDeviceDapper.Query<LiefBewertungChargenAnaItem>(mandant.MainDevice, sql, new
      {
        Mandant = mandant.Id,
        connectionId = connectionId
      });

      return liefBewertung;
    }

    /// <summary>
    /// Both statements run in one batch and clear the rating table and its Values table for this
    /// connection only. Execute calls this first so rows from an earlier run are not mixed into the
    /// new one.
    /// </summary>
    public static void Delete(Mandant mandant, int connectionId)
    {
      var sql = "delete from tdalnoViaAnalysenLieferantenBewertung where Mandant = @Mandant and ConnId = @connectionId; " +
          "delete from tdalnoViaAnalysenLieferantenBewertungValues where Mandant = @Mandant and ConnId = @connectionId";

      GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
      {
        Mandant = mandant.Id,
        connectionId = connectionId
      });
    }

    public static void ExecuteBewertung(Mandant mandant, int connectionId, LiefBewertungKeyItem liefBewertungKeyItem)
    {
      // The procedure gets its arguments by position, so the order of the names in this string
      // must match the procedure's parameter order; the anonymous object's property names only
      // bind to the @ names.
      var sql = "EXEC [dbo].[dalnoViaAnalysenPrepareLieferantenBewertung] " +
          " @connectionId, @Mandant, @LieferantVon, @LieferantBis, @LieferantengruppeVon, @LieferantengruppeBis, " +
          "@PeriodeVon, @PeriodeBis, @ArtikelVon, @ArtikelBis, @AuspraegungId, @ArtikelGruppeVon, @ArtikelGruppeBis, " +
          "@ArtikelgruppeTempSelectKey, @ChargeVon, @ChargeBis, @VerfallsdatumVon, @VerfallsdatumBis, @ErstelltDatumVon, " +
          "@ErstelltDatumBis, @EKBelegBelId";

      GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
      {
        Mandant = mandant.Id,
        connectionId = connectionId,
        liefBewertungKeyItem.LieferantVon,
        liefBewertungKeyItem.LieferantBis,
        liefBewertungKeyItem.LieferantengruppeVon,
        liefBewertungKeyItem.LieferantengruppeBis,
        liefBewertungKeyItem.PeriodeVon,
        liefBewertungKeyItem.PeriodeBis,
        liefBewertungKeyItem.ArtikelVon,
        liefBewertungKeyItem.ArtikelBis,
        liefBewertungKeyItem.AuspraegungId,
        liefBewertungKeyItem.ArtikelGruppeVon,
        liefBewertungKeyItem.ArtikelGruppeBis,
        liefBewertungKeyItem.ArtikelgruppeTempSelectKey,
        liefBewertungKeyItem.ChargeVon,
        liefBewertungKeyItem.ChargeBis,
        liefBewertungKeyItem.VerfallsdatumVon,
        liefBewertungKeyItem.VerfallsdatumBis,
        liefBewertungKeyItem.ErstelltDatumVon,
        liefBewertungKeyItem.ErstelltDatumBis,
        liefBewertungKeyItem.EKBelegBelId
      });
    }

    /// <summary>
    /// Updates every account of the client that has at least one work row for this connection,
    /// setting USER_CharAnaLiefBewertung to the largest value of the ABC column chosen by
    /// bewertungFunction. The choice ignores case through UPPER, and any other value, including
    /// null, falls to the Avg column; for example 'max' picks BewertungABCLieferantNachChargenMax.
    /// Being strings, the values compare as text, so rows 'A' and 'C' give 'C'. The exists clause
    /// keeps accounts without rows from being overwritten with NULL by the empty subquery.
    /// </summary>
    public static void RefreshBewertung(Mandant mandant, int connectionId, string bewertungFunction)
    {
      var sql = "update k set USER_CharAnaLiefBewertung = (select " +
        "max(" +
        "case UPPER(@bewertungFunction) " +
        " when 'SUM' THEN c.BewertungABCLieferantNachChargen " +
        "when 'MAX' THEN c.BewertungABCLieferantNachChargenMax " +
        "when 'MIN' THEN c.BewertungABCLieferantNachChargenMin " +
        "when 'AVG' THEN c.BewertungABCLieferantNachChargenAvg " +
        "else c.BewertungABCLieferantNachChargenAvg " +
        " end) " +
        "from tdalnoViaAnalysenLieferantenBewertung c where Mandant = @Mandant and ConnId = @connectionId and A0Empfaenger = k.Kto) from ELBELORKontokorrent k where k.Mandant = @Mandant and exists (select 1 from tdalnoViaAnalysenLieferantenBewertung c where Mandant = @Mandant and ConnId = @connectionId and A0Empfaenger = k.Kto)";
      GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
      {
        Mandant = mandant.Id,
        bewertungFunction = bewertungFunction,
        connectionId = connectionId
      });
    }

    public static void ResetBewertung(Mandant mandant, LiefBewertungKeyItem liefBewertungKeyItem)
    {
      var sql = "update ELBELORKontokorrent set USER_CharAnaLiefBewertung = NULL";

      if (DateTimeHelper.IsValidDate(liefBewertungKeyItem.DatumAbLieferantenbewertung))
        sql += ", USER_CharAnaLiefBewertungAbDatum = @DatumAbLieferantenbewertung";

      sql += " where Mandant = @Mandant and Aktiv = -1";

      if (!string.IsNullOrWhiteSpace(liefBewertungKeyItem.LieferantVon))
        sql += " and Kto >= @LieferantVon";

      if (!string.IsNullOrWhiteSpace(liefBewertungKeyItem.LieferantBis))
        sql += " and Kto <= @LieferantBis ";

      GenericDeviceDapper.Execute(mandant.MainDevice, sql,
        new { Mandant = mandant.Id, liefBewertungKeyItem.DatumAbLieferantenbewertung, liefBewertungKeyItem.LieferantVon, liefBewertungKeyItem.LieferantBis });
    }

    /// <summary>
    /// Deletes today's tracking rows for the accounts in this run, then inserts one row per account
    /// with the largest chosen ABC value and today's date, so a second run on the same day replaces
    /// rather than adds rows. Style 104 formats dates as dd.mm.yyyy, so the delete compares the day
    /// only and ignores any time part. Through the inner join, work rows whose A0Empfaenger has no
    /// account in ELBELORKontokorrent are not tracked. The CASE follows the same rules as in
    /// RefreshBewertung.
    /// </summary>
    public static void SaveTracking(Mandant mandant, int connectionId, string bewertungFunction)
    {
      var sql =
        "delete from dalnoViaLieferantbewertungTracking where Mandant = @Mandant and CONVERT(varchar(max), Datum, 104) = CONVERT(varchar(max), @Datum, 104) and Kto in (select A0Empfaenger from tdalnoViaAnalysenLieferantenBewertung where Mandant = @Mandant and ConnId = @connectionId); " +
        "insert into dalnoViaLieferantbewertungTracking(Mandant, Kto, Bewertung, Datum) " +
        "select c.Mandant, c.A0Empfaenger, max(" +
        "case UPPER(@bewertungFunction) " +
        "     when 'SUM' THEN c.BewertungABCLieferantNachChargen " +
        "     when 'MAX' THEN c.BewertungABCLieferantNachChargenMax " +
        "     when 'MIN' THEN c.BewertungABCLieferantNachChargenMin " +
        "     when 'AVG' THEN c.BewertungABCLieferantNachChargenAvg " +
        "     else c.BewertungABCLieferantNachChargenAvg " +
        "     end " +
        " ), @Datum from tdalnoViaAnalysenLieferantenBewertung c with (readuncommitted) " +
        "inner join ELBELORKontokorrent k with (readuncommitted) on k.Mandant = c.Mandant and k.Kto = c.A0Empfaenger where c.Mandant = @Mandant and c.ConnId = @connectionId " +
        "group by c.Mandant, c.A0Empfaenger";

      GenericDeviceDapper.Execute(mandant.MainDevice, sql,
        new { Mandant = mandant.Id, connectionId = connectionId, bewertungFunction = bewertungFunction, Datum = DateTime.Now.Date });
    }

    /// <summary>
    /// Writes ignoreValue into USER_CharAnaLiefBewertungIgnore of the one purchase document with
    /// this BelId and client; nothing here reruns the rating.
    /// </summary>
    public static void RefreshBelegIgnoreStatus(Mandant mandant, int belId, short ignoreValue)
    {
      var belegTableName = "KHKEKBelege"; // EK-Belege (Eingang)

      var sql = "update " + belegTableName + " set USER_CharAnaLiefBewertungIgnore = @ignoreValue where Mandant = @Mandant and BelId = @belId";

      GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id, belId = belId, ignoreValue = ignoreValue });
    }
  }

  /// <summary>
  /// Filter for a rating run; each Von/Bis pair gives the bounds of a range and the nullable values
  /// can be left unset. ExecuteBewertung passes all fields but DatumAbLieferantenbewertung to the
  /// procedure, while ResetBewertung uses only LieferantVon, LieferantBis and
  /// DatumAbLieferantenbewertung.
  /// </summary>
  public class LiefBewertungKeyItem
  {
    public string LieferantVon { get; set; }
    public string LieferantBis { get; set; }
    public string LieferantengruppeVon { get; set; }
    public string LieferantengruppeBis { get; set; }
    public int? PeriodeVon { get; set; }
    public int? PeriodeBis { get; set; }
    public string ArtikelVon { get; set; }
    public string ArtikelBis { get; set; }
    public int? AuspraegungId { get; set; }
    public string ArtikelGruppeVon { get; set; }
    public string ArtikelGruppeBis { get; set; }
    public string ArtikelgruppeTempSelectKey { get; set; }
    public string ChargeVon { get; set; }
    public string ChargeBis { get; set; }
    public DateTime? VerfallsdatumVon { get; set; }
    public DateTime? VerfallsdatumBis { get; set; }
    public DateTime? ErstelltDatumVon { get; set; }
    public DateTime? ErstelltDatumBis { get; set; }
    public int? EKBelegBelId { get; set; }
    public DateTime? DatumAbLieferantenbewertung { get; set; }
  }

  /// <summary>
  /// Ties a client, its connection id and a rating function together so that every step of a run
  /// works on the same work rows.
  /// </summary>
  public class LiefBewertungManager
  {
    public Mandant Mandant { get; }

    public int ConnectionId { get; }

    public string BewertungFunction { get; }

    public LiefBewertungManager(Mandant mandant, string bewertungFunction)
    {
      Mandant = mandant;
      // The id is read once here; later calls keep using this value.
      ConnectionId = mandant.MultiUserServiceMain.ConnectionId;
      BewertungFunction = bewertungFunction;
    }

    /// <summary>
    /// The order is required: Delete clears old rows, ExecuteBewertung fills them, and
    /// RefreshBewertung and SaveTracking both read what it wrote. Each step is its own statement,
    /// so if one throws, the steps before it stay applied as far as this method goes.
    /// </summary>
    public void Execute(LiefBewertungKeyItem liefBewertungKeyItem)
    {
      try
      {
        LiefBewertungData.Delete(Mandant, ConnectionId);
        LiefBewertungData.ExecuteBewertung(Mandant, ConnectionId, liefBewertungKeyItem);
        LiefBewertungData.RefreshBewertung(Mandant, ConnectionId, BewertungFunction);
        LiefBewertungData.SaveTracking(Mandant, ConnectionId, BewertungFunction);
      }
      catch (Exception e)
      {
        TraceLog.LogException(e);
        // A bare throw rethrows after logging and keeps the original stack trace for the caller.
        throw;
      }
    }

    /// <summary>
    /// Only clears account ratings for the filter; it uses no connection id and leaves the work
    /// table as it is.
    /// </summary>
    public void ResetBewertung(LiefBewertungKeyItem liefBewertungKeyItem)
    {
      try
      {
        LiefBewertungData.ResetBewertung(Mandant, liefBewertungKeyItem);
      }
      catch (Exception e)
      {
        TraceLog.LogException(e);
        throw;
      }
    }
  }

}
