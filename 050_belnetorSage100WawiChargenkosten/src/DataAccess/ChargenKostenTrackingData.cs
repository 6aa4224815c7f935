/*
 * Reads and inserts lot cost tracking rows in dalnoViaKostenTracking, either by tracking id or by
 * item, variant and lot. The three statements are built once by SqlBuilder from an empty
 * ChargenKostenTrackingItem and reused by every call.
 */
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
  /// <summary>
  /// Reads and writes lot cost tracking entries in dalnoViaKostenTracking.
  /// </summary>
  public static class ChargenKostenTrackingData
  {
    #region private members

    private const string Table = "dalnoViaKostenTracking";

    /// <summary>
    /// Filter used for the lookup of a single entry by its id within one client.
    /// </summary>
    private const string ClauseId = "Mandant = @Mandant AND TrackingId = @TrackingId";
    /// <summary>
    /// Filter used for the list of entries of one lot. A lot is identified by item, variant and lot
    /// number within the client.
    /// </summary>
    private const string Clause = "Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge";

    /// <summary>
    /// Static readonly initialisers run once when the class is first used, so each statement text
    /// is generated a single time. TrackingId is passed separately to the insert builder.
    /// </summary>
    private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new ChargenKostenTrackingItem(),
                                                                                   Table, null,
                                                                                   @"TrackingId",
                                                                                   false);
    private static readonly string SelectStatementById = SqlBuilder.GetSqlSelectString(new ChargenKostenTrackingItem(),
                                                                              Table,
                                                                              ClauseId, null, false);
    private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new ChargenKostenTrackingItem(),
                                                                              Table,
                                                                              Clause, null, false);
    #endregion

    #region Reading ChargenKostenTrackingItem
    /// <summary>
    /// Read a ChargenKostenTrackingItem.
    /// </summary>
    public static ChargenKostenTrackingItem Get(Mandant man, int trackingId)
    {
      var statement = SelectStatementById;

      // The client id is cast to short to match the Mandant parameter used by the other
      // statements.
      var param = new { Mandant = (short)man.Id, trackingId };

      return man.MainDevice.QueryFirstOrDefault<ChargenKostenTrackingItem>(statement, param);
    }

    /// <summary>
    /// Read a list of ChargenKostenTrackingItemen.
    /// </summary>
    public static IList<ChargenKostenTrackingItem> GetList(Mandant man, string artikel, int auspraegungId, string charge)
    {
      var statement = SelectStatement;

      var param = new {Mandant = (short) man.Id, artikel, auspraegungId, charge };

      // All tracking entries for the lot are materialised into a list before being returned.
      return man.MainDevice.Query<ChargenKostenTrackingItem>(statement, param).ToList();
    }

    /// <summary>
    /// Write a new ChargenKostenTrackingItem.
    /// </summary>
    public static void Insert(Mandant man, ChargenKostenTrackingItem item)
    {
      // The item itself is the parameter object, so its properties supply the values of the insert
      // statement.
      man.MainDevice.Execute(InsertStatement, item);
    }
    #endregion
  }
}
