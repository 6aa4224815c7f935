/*
 * Stores and evaluates the analysis results of a batch in dalnoViaAnalysen, where Mandant and
 * AnalysenID identify each row. Rows are read one at a time, or as lists per article variant and
 * batch, optionally narrowed to one characteristic. AddArtikelAnalysemerkmaleDefault fills an
 * empty batch with rows from the article's active characteristics, using
 * ArtikelAnalyseMerkmalItem.ToChargeAnalyseItem and Insert. GetAnalysemerkmalBewertung passes the
 * rating to a stored procedure. Insert, Update and Upsert all require a Mandant and a non-blank
 * AnalysenReferenz, and Insert and Upsert also draw a new AnalysenID when it is zero.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration;
using belnetor.Shared.Data;

using NCalc;

namespace belnetor.RENROZO.Chargen
{
  /// <summary>
  /// Data access for batch analysis results in dalnoViaAnalysen, keyed by Mandant and AnalysenID.
  /// </summary>
  public static class ChargeAnalyseData
  {
    const string Table = "dalnoViaAnalysen";

    const string Clause = "Mandant = @Mandant AND AnalysenID = @AnalysenID";

    /// <summary>
    /// Selects all analysis rows of one batch. The batch is matched together with the article
    /// number and AuspraegungID, not on its own.
    /// </summary>
    const string ClauseListCharge =
      "Mandant = @Mandant" +
      " AND Artikelnummer = @Artikelnummer" +
      " AND AuspraegungID = @AuspraegungID" +
      " AND Charge = @Charge";
    
    /// <summary>
    /// Narrows the batch list to one characteristic. Several rows may match, so this clause feeds
    /// GetList rather than a single read.
    /// </summary>
    const string ClauseListChargeMerkmal =
      ClauseListCharge +
      " AND MerkmalID = @MerkmalID";

    const string SqlReadOnlyProperties = "Timestamp";

    static string GetInsertStatement(IDbConnection connection, IDbTransaction transaction = null)
    {
      return SqlBuilder.GetSqlInsertString<ChargeAnalyseItem>(connection, transaction, Table, null, SqlReadOnlyProperties, true);
    }

    static string GetUpsertStatement(IDbConnection connection, IDbTransaction transaction = null)
    {
      return SqlBuilder.GetSqlUpsertString<ChargeAnalyseItem>(connection, transaction, Table, Clause, null, SqlReadOnlyProperties, true);
    }

    static string GetUpdateStatement(IDbConnection connection, IDbTransaction transaction = null)
    {
      return SqlBuilder.GetSqlUpdateString<ChargeAnalyseItem>(connection, transaction, Table, Clause, SqlReadOnlyProperties, true);
    }

    #region Queries Singles
    public static ChargeAnalyseItem Get(IDbConnection conn, IDbTransaction trans, short mandant, int analysenId)
    {
      // Reads through readuncommitted, so uncommitted rows are visible. Returns null when no row
      // has this AnalysenID.
      return conn.QueryWithUserFieldsFirstOrDefault<ChargeAnalyseItem>(
        $"SELECT * FROM {Table} WITH (readuncommitted) WHERE {Clause}",
        new { mandant, analysenId },
        trans);
    }

    #endregion

    #region Queries Lists
    public static IEnumerable<ChargeAnalyseItem> GetList(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge)
    {
      // artikel is renamed artikelnummer so that the anonymous object supplies @Artikelnummer.
      var parameters = new { mandant, artikelnummer = artikel, auspraegungId, charge };
      return conn.QueryWithUserFields<ChargeAnalyseItem>(
        $"SELECT * FROM {Table} WITH (readuncommitted) WHERE {ClauseListCharge}",
        parameters,
        trans);
    }
    public static IEnumerable<ChargeAnalyseItem> GetList(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge, int merkmalId)
    {
      var parameters = new { mandant, artikelnummer = artikel, auspraegungId, charge, merkmalId };
      return conn.QueryWithUserFields<ChargeAnalyseItem>(
        $"SELECT * FROM {Table} WITH (readuncommitted) WHERE {ClauseListChargeMerkmal}",
        parameters,
        trans);
    }

    public static void AddArtikelAnalysemerkmaleDefault(IDbConnection conn, IDbTransaction trans, short mandant, string artikelnummer, int auspraegungId,
      string charge)
    {
      // Any existing row, even one for a single characteristic, stops the fill. Characteristics
      // added to the article later are therefore not added to a batch that already has analyses.
      var items = GetList(conn, trans, mandant, artikelnummer, auspraegungId, charge);
      if (items.Any())
        return;

      // Only active assignments are taken. ToList runs the query once, before the loop starts
      // inserting into the same table.
      var merkmale = ArtikelAnalyseMerkmalData.Get(conn, trans, mandant, artikelnummer, auspraegungId, true).ToList();
      if (!merkmale.Any())
        return;

      foreach (var merkmal in merkmale)
      {
        // Returns null for assignments without a MerkmalID or without a master entry, and those
        // are skipped. For example, three active assignments, one of which points at a missing
        // master row, yield two inserted rows, each with its own AnalysenID.
        var item = merkmal.ToChargeAnalyseItem(conn, trans, mandant, charge);
        if (item != null)
          Insert(conn, trans, item);
      }
    }

    /// <summary>
    /// Rates a measured value through the stored procedure dalnoViaAnalysenCalcBewertung. Target
    /// and actual value are passed as strings, whatever the characteristic type; the result is null
    /// when the procedure leaves the output parameter empty.
    /// </summary>
    public static decimal? GetAnalysemerkmalBewertung(IDbConnection conn, IDbTransaction trans, short mandant, ChargeAnalyseItem item, string sollwert, string istwert)
    {
      // The Mandant comes from the argument, not from item.Mandant; the article, variant and
      // characteristic come from the item.
      var parameters = new DynamicParameters();

      parameters.Add("@Mandant", mandant);
      parameters.Add("@Artikelnummer", item.Artikelnummer);
      parameters.Add("@AuspraegungID", item.AuspraegungID);
      parameters.Add("@MerkmalID", item.MerkmalID);
      parameters.Add("@IstWert", istwert);
      parameters.Add("@SollWert", sollwert);

      // The procedure fills this output slot. It is read back after Execute, which is the only
      // point where its value is available.
      parameters.Add("@returnvalue", dbType: DbType.Decimal, direction: ParameterDirection.Output);

      conn.Execute(
        @"dalnoViaAnalysenCalcBewertung",
        parameters,
        trans,
        null,
        commandType: CommandType.StoredProcedure);

      return parameters.Get<decimal?>("@returnvalue");
    }
    #endregion

    #region Insert/Update/Delete
    public static void Insert(IDbConnection conn, IDbTransaction trans, ChargeAnalyseItem item)
    {
      if (item.Mandant == 0)
        throw new ApplicationException("Mandant ist leer.");

      // IsNullOrWhiteSpace also rejects a reference made only of spaces.
      if (string.IsNullOrWhiteSpace(item.AnalysenReferenz))
        throw new ApplicationException("AnalysenReferenz ist leer.");

      // Zero means the row is new. The number comes from GetChargenTan for this table and Mandant
      // and is stored in the item, so callers can use it after the insert.
      if (item.AnalysenID == 0)
        item.AnalysenID = ChargeDataFunctions.GetChargenTan(conn, trans, Table, item.Mandant);

      conn.Execute(GetInsertStatement(conn, trans), item.GetDynamicParameters(), trans);
    }

    public static void Update(IDbConnection conn, IDbTransaction trans, ChargeAnalyseItem item)
    {
      if (item.Mandant == 0)
        throw new ApplicationException("Mandant ist leer.");

      if (string.IsNullOrWhiteSpace(item.AnalysenReferenz))
        throw new ApplicationException("AnalysenReferenz ist leer.");

      // Update keeps AnalysenID as given, so the item must already carry the key of an existing
      // row. No ID is generated here.
      conn.Execute(GetUpdateStatement(conn, trans), item.GetDynamicParameters(), trans);
    }

    public static void Upsert(IDbConnection conn, IDbTransaction trans, ChargeAnalyseItem item)
    {
      if (item.Mandant == 0)
        throw new ApplicationException("Mandant ist leer.");

      if (string.IsNullOrWhiteSpace(item.AnalysenReferenz))
        throw new ApplicationException("AnalysenReferenz ist leer.");

      // Follows the same ID rule as Insert. A nonzero AnalysenID lets the upsert find an existing
      // row through Clause.
      if (item.AnalysenID == 0)
        item.AnalysenID = ChargeDataFunctions.GetChargenTan(conn, trans, Table, item.Mandant);

      conn.Execute(GetUpsertStatement(conn, trans), item.GetDynamicParameters(), trans);
    }

    /// <summary>
    /// Built once from Table and Clause. Both are consts, so they are available when this static
    /// initializer runs.
    /// </summary>
    static readonly string DeleteStatement = $"DELETE FROM {Table} WHERE {Clause}";

    public static void Delete(IDbConnection conn, IDbTransaction trans, ChargeAnalyseItem item)
    {
      // Only the item's Mandant and AnalysenID are used.
      Delete(conn, trans, item.Mandant, item.AnalysenID);
    }

    public static void Delete(IDbConnection conn, IDbTransaction trans, short mandant, int analysenId)
    {
      var parameters = new { mandant, analysenId };
      conn.Execute(DeleteStatement, parameters, trans);
    }
    #endregion
  }

  public class ChargeAnalyseItem : UserDefinedFieldEntityBase
  {
    public override string UserDefinedFieldsClassName => "abaAnalysenMerkmal";

    public static bool SupportsUserFields = true;

    public short Mandant { get; set; }
    public string Artikelnummer { get; set; }
    public int AuspraegungID { get; set; }
    public string Charge { get; set; }
    public string AnalysenReferenz { get; set; }
    public string AnalysenReferenzBezeichnung { get; set; }
    public int MerkmalID { get; set; }
    public string Bezeichnung { get; set; }
    public int? MerkmalGruppe { get; set; }
    public string Testmethode { get; set; }
    public string Bemerkungen { get; set; }
    public string Bearbeiter { get; set; }
    public DateTime? Datum { get; set; }
    public string StatusBearbeiter { get; set; }
    public DateTime? StatusDatum { get; set; }
    public int AnalysenID { get; set; }
    public string ProbenPalette { get; set; }
    public string ProbenQuelle { get; set; }
    public decimal? IstwertNum { get; set; }
    public decimal? SollwertNum { get; set; }
    public decimal? ToleranzAbsolutMinNum { get; set; }
    public decimal? ToleranzAbsolutMaxNum { get; set; }
    public string IstwertText { get; set; }
    public string SollwertText { get; set; }
    public string ToleranzAbsolutMinText { get; set; }
    public string ToleranzAbsolutMaxText { get; set; }
    public DateTime? IstwertDate { get; set; }
    public DateTime? SollwertDate { get; set; }
    public DateTime? ToleranzAbsolutMinDate { get; set; }
    public DateTime? ToleranzAbsolutMaxDate { get; set; }
    public decimal? Bewertung { get; set; }
    public int? WiederholungsID { get; set; }
    public string WiederholungsTyp { get; set; }
    public int? UrsprungsAnalysenID { get; set; }
    public string UrsprungsAnalysenText { get; set; }
    public int? ReferenceAnalysenID { get; set; }
    public string IstwertOperator { get; set; }
    public short? IstAusserToleranz { get; set; }
    public byte[] Timestamp { get; set; }

    /// <summary>
    /// Replaces UserDefinedFields with the definitions the provider returns for the class name. A
    /// blank name, which is possible only if a derived class overrides it, leaves the existing
    /// fields untouched.
    /// </summary>
    public void InitUserfields(IDbConnection conn, IDbTransaction trans)
    {
      if (string.IsNullOrWhiteSpace(UserDefinedFieldsClassName))
        return;

      UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, UserDefinedFieldsClassName);
    }
  }
}
