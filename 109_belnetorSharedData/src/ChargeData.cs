/*
 * Reads and writes batch rows in ELBELORChargen and, for newly written batches, adds an initial
 * release status tracking entry and initial analyses. Every lookup builds its WHERE clause through
 * GetClauseElbelorChargen, which adds the AuspraegungId filter only when the schema has that
 * column, and binds the named parameters Mandant, Artikel, AuspraegungId and Charge. The write
 * methods normalise each item with AddMissingDetails before executing. Upsert and
 * InsertIfNotExists call ChargeExists around the write to decide whether the tracking and analysis
 * steps run. All calls share the caller's connection and transaction, so these follow-up rows
 * commit or roll back together with the batch.
 */
namespace belnetor.Shared.Data
{
  using belnetor.Shared.Data.Data;
  using Dapper;
  using System;
  using System.Collections.Generic;
  using System.Data;
  using System.Linq;

  /// <summary>
  /// Static data access for batches in ELBELORChargen. AuspraegungId and abaFreigabeStatus are used
  /// only when the schema has the AuspraegungId column.
  /// </summary>
  public static class ChargeData
  {
    /// <summary>
    /// Appended to ReadonlyProperties when the AuspraegungId column is missing, giving the list
    /// "Timestamp,AuspraegungId, abaFreigabeStatus" for the statement builders.
    /// </summary>
    private const string IgnoreProperties = "AuspraegungId, abaFreigabeStatus";
    private const string ReadonlyProperties = "Timestamp";


    #region Get
    public static ChargeItem GetCharge(IDbConnection conn, IDbTransaction trans, short manId, string artikel, int auspraegungId, string charge)
    {
      // A blank charge adds no Charge filter, so the query then matches all batches of the article
      // rather than one.
      var sql = $"select * from ELBELORChargen with (readuncommitted) where " + GetClauseElbelorChargen(conn, trans, artikel, charge);
      var param = new
      {
        Mandant = manId,
        Artikel = artikel,
        AuspraegungId = auspraegungId,
        Charge = charge,
      };

      return conn.QueryWithUserFieldsFirstOrDefault<ChargeItem>(sql, param, trans);
    }
    #endregion Get

    #region GetAll
    public static IEnumerable<ChargeItem> GetChargen(IDbConnection conn, IDbTransaction trans, short manId, string artikel, int auspraegungId, string[] chargen)
    {
      // Null entries are removed first; when nothing is left, or chargen itself is null, the
      // Charge filter is dropped and every batch of the article is returned.
      if (chargen != null && chargen.Contains(null)) chargen = chargen.Where(p => p != null).ToArray();
      string clause = GetClauseElbelorChargen(conn, trans, artikel);
      if (chargen?.Length > 0)
      {
        // Dapper expands the array bound to @Charge into a parameter list, e.g. two entries give
        // Charge in (@Charge1, @Charge2).
        clause += " and Charge in @Charge";
      }

      var sql = $"select * from ELBELORChargen with (readuncommitted) where " + clause;
      var param = new
      {
        Mandant = manId,
        Artikel = artikel,
        AuspraegungId = auspraegungId,
        Charge = chargen
      };

      return conn.QueryWithUserFields<ChargeItem>(sql, param, trans);
    }

    public static DateTime? GetVerfallsdatum(IDbConnection conn, IDbTransaction trans, short manId, string artikel, int auspraegungId, string charge)
    {
      var sql = $"select Verfallsdatum from ELBELORChargen with (readuncommitted) where " + GetClauseElbelorChargen(conn, trans, artikel, charge);
      var param = new
      {
        Mandant = manId,
        Artikel = artikel,
        AuspraegungId = auspraegungId,
        Charge = charge,
      };

      // A missing row and a row with a null date both give null.
      return conn.ExecuteScalar<DateTime?>(sql, param, trans);
    }

    public static FreigabeStatus GetFreigabeStatus(IDbConnection conn, IDbTransaction trans, short manId, string artikel, int auspraegungId, string charge)
    {
      // Without the AuspraegungId column the abaFreigabeStatus column is not used either, so every
      // batch counts as Freigegeben without a query.
      if (!DataSchemaHelper.AuspraegungIdExists(conn, trans))
        return FreigabeStatus.Freigegeben;

      var sql = $"select abaFreigabeStatus from ELBELORChargen with (readuncommitted) where " + GetClauseElbelorChargen(conn, trans, artikel, charge);
      var param = new
      {
        Mandant = manId,
        Artikel = artikel,
        AuspraegungId = auspraegungId,
        Charge = charge,
      };

      // The stored int is cast to the enum as is; with no matching row Dapper's ExecuteScalar
      // yields 0.
      return (FreigabeStatus)conn.ExecuteScalar<int>(sql, param, trans);
    }

    public static bool ChargeExists(IDbConnection conn, IDbTransaction trans, short manId, string artikel, int auspraegungId, string charge)
    {
      var sql = $"select 1 from ELBELORChargen with (readuncommitted) where " + GetClauseElbelorChargen(conn, trans, artikel, charge);
      var param = new
      {
        Mandant = manId,
        Artikel = artikel,
        AuspraegungId = auspraegungId,
        Charge = charge,
      };

      // select 1 returns true only when a row matches; no row converts to false.
      return conn.ExecuteScalar<bool>(sql, param, trans);
    }
    #endregion GetAll

    #region Insert, Upsert
    public static void Insert(IDbConnection conn, IDbTransaction trans, IEnumerable<ChargeItem> items)
    {
      if (items == null || !items.Any()) 
        return;

      // Which properties the statements skip depends on the schema: only Timestamp when
      // AuspraegungId exists, Timestamp plus IgnoreProperties otherwise.
      var props = DataSchemaHelper.AuspraegungIdExists(conn, trans) ? ReadonlyProperties : ReadonlyProperties + ',' + IgnoreProperties;
      // The statement is built once from the first item and reused for all items, which only bind
      // their own values through GetDynamicParameters.
      var sql = items.First().GetSqlInsertString("ELBELORChargen", null, props, false);

      foreach (var item in items)
      {
        // AddMissingDetails changes the caller's item in place before its values are bound.
        AddMissingDetails(item);
        conn.Execute(sql, item.GetDynamicParameters(), trans);
      }
    }

    public static void Upsert(IDbConnection conn, IDbTransaction trans, IEnumerable<ChargeItem> items)
    {
      if (items == null || !items.Any()) 
        return;

      var props = DataSchemaHelper.AuspraegungIdExists(conn, trans) ? ReadonlyProperties : ReadonlyProperties + ',' + IgnoreProperties;

      foreach (var item in items)
      {
        // The clause depends on the item, since a blank Charge drops the Charge condition from the
        // upsert's match.
        var sql = item.GetSqlUpsertString("ELBELORChargen", GetClauseElbelorChargen(conn, trans, item.Artikel, item.Charge), null, props, false);
        AddMissingDetails(item);

        // isInsert is true when the batch did not exist yet. It must be read before
        // Execute, because afterwards the row always exists.
        var isInsert = !ChargeExists(conn, trans, item.Mandant, item.Artikel, item.AuspraegungId, item.Charge);

        conn.Execute(sql, item.GetDynamicParameters(), trans);

        // Tracking and analyses are written only for batches this upsert created; updating an
        // existing batch writes neither.
        if (isInsert)
        {
          InsertInitialChargenTracking(conn, trans, item);
          InsertInitialChargenAnalysen(conn, trans, item);
        }
      }
    }

    public static void InsertIfNotExists(IDbConnection conn, IDbTransaction trans, IEnumerable<ChargeItem> items)
    {
      if (items == null || !items.Any()) 
        return;

      var firstItem = items.First();
      var props = DataSchemaHelper.AuspraegungIdExists(conn, trans) ? ReadonlyProperties : ReadonlyProperties + ',' + IgnoreProperties;

      foreach (var item in items)
      {
        AddMissingDetails(item);

        // The statement text comes from the first item while the clause and parameters come from
        // the current one.
        var sql = firstItem.GetSqlInsertIfNotExistsString("ELBELORChargen", GetClauseElbelorChargen(conn, trans, item.Artikel, item.Charge), null, props, false);
        conn.Execute(sql, item.GetDynamicParameters(), trans);

        // Despite its name, isInsert is true whenever the row exists after the statement, whether
        // it was just inserted or already there, so the analyses procedure runs in both cases and
        // tracking relies on its own duplicate check.
        var isInsert = ChargeExists(conn, trans, item.Mandant, item.Artikel, item.AuspraegungId, item.Charge);
        if (!isInsert)
        {
          // Ausprägung existierte nicht? Dann handelt es sich um eine falsche Ausprägung. Keine weitere Aktion notwendig.
          continue;
        }

        InsertInitialChargenTracking(conn, trans, item);
        InsertInitialChargenAnalysen(conn, trans, item);
      }
    }

    public static ChargeItem Create(IDbConnection conn, IDbTransaction transaction, short manId, string artikel, int auspraegungId, string charge, DateTime? verfallsdatum)
    {
      // Builds an unsaved item; Langtext starts as ".", the same placeholder AddMissingDetails
      // sets for a blank text.
      var newItem = new ChargeItem
      {
        Mandant = manId,
        Charge = charge,
        Artikel = artikel,
        AuspraegungId = auspraegungId,
        Verfallsdatum = verfallsdatum,
        Langtext = ".",
      };
      
      // SDDEV-13860 anfügen der UserDefinedFields an das objekt
      newItem.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, transaction, newItem.UserDefinedFieldsClassName);

      return newItem;
    }
    #endregion Insert/Upsert

    #region private functions
    private static string GetClauseElbelorChargen(IDbConnection conn, IDbTransaction trans, string artikel, string charge = null)
    {
      // With the column, artikel "A1" and charge "C7" give conditions on Mandant, Artikel,
      // AuspraegungId and Charge; with charge null or "  " the Charge part is left out.
      if (DataSchemaHelper.AuspraegungIdExists(conn, trans))
        return $"Mandant = @Mandant and Artikel = @Artikel and AuspraegungId = @AuspraegungId " + (!string.IsNullOrWhiteSpace(charge) ? " and Charge = @Charge" : "");
      else
        return $"Mandant = @Mandant and Artikel = @Artikel " + (!string.IsNullOrWhiteSpace(charge) ? " and Charge = @Charge" : "");
    }

    private static void AddMissingDetails(ChargeItem item)
    {
      // A null date becomes DateTime.MinValue here, so it goes through the same
      // IsSageValidDateTime check as a set date; any date that fails the check is stored as null.
      if (!item.Verfallsdatum.GetValueOrDefault().IsSageValidDateTime())
      {
        item.Verfallsdatum = null;
      }

      if (item.Langtext == null || string.IsNullOrWhiteSpace(item.Langtext)) item.Langtext = ".";
    }

    private static bool ChargeFreigabeStatusTrackingExists(IDbConnection conn, IDbTransaction trans, short manId, string artikel, int auspraegungId, string charge, short freigabeStatus)
    {
      // Matches only an entry whose FreigabeStatusNeu equals the given status, so earlier entries
      // with other statuses still count as not tracked.
      var sql =
@"SELECT 1
  FROM dalnoViaFreigabeStatusTracking WITH (readuncommitted)
WHERE Mandant = @Mandant
  AND Artikelnummer = @artikel 
  AND AuspraegungId = @AuspraegungId
  AND Charge = @charge 
  AND FreigabeStatusNeu = @freigabeStatus
ORDER BY RecordId DESC";
      var param = new { Mandant = manId, artikel, auspraegungId, charge, freigabeStatus };

      return conn.ExecuteScalar<bool>(sql, param, trans);
    }

    /// <summary>
    /// Skipped when dalnoViaAnalysen is missing. Otherwise it runs the stored procedure with a
    /// fixed last argument of -1.
    /// </summary>
    private static void InsertInitialChargenAnalysen(IDbConnection conn, IDbTransaction trans, ChargeItem item)
    {
      if (!DataSchemaHelper.ObjectExists(conn, trans, "dalnoViaAnalysen"))
        return;

      var sql =
"EXECUTE [dbo].[abaspInsertAnalysenByArtikelAnalysen] @Mandant, @Artikel, @AuspraegungId, @Charge, -1";
      // The property names Mandant, Artikel, AuspraegungId and Charge of the anonymous type supply
      // the four named placeholders.
      var param = new { item.Mandant, item.Artikel, item.AuspraegungId, item.Charge };

      conn.Execute(sql, param, trans);
    }

    /// <summary>
    /// Does nothing without the tracking table or when the current status is already tracked. The
    /// old status is read from ELBELORChargen and falls back to 0.
    /// </summary>
    private static void InsertInitialChargenTracking(IDbConnection conn, IDbTransaction trans, ChargeItem item)
    {
      if (!DataSchemaHelper.ObjectExists(conn, trans, "dalnoViaFreigabeStatusTracking")) 
        return;

      // The item's current abaFreigabeStatus is both the status checked here and the value written
      // as FreigabeStatusNeu, cast to short for the column.
      if (ChargeFreigabeStatusTrackingExists(conn, trans, item.Mandant, item.Artikel, item.AuspraegungId, item.Charge, (short)item.abaFreigabeStatus)) 
        return;

      // StatusDatum is taken from the server clock with GetDate().
      var sql =
@"INSERT INTO dalnoViaFreigabeStatusTracking (Mandant, Artikelnummer, AuspraegungId, Charge, FreigabeStatusNeu, StatusDatum, FreigabeStatus) VALUES 
(
  @Mandant
, @Artikel
, @AuspraegungId
, @Charge
, @FreigabeStatusNeu
, GetDate()
, isnull((select top 1 abaFreigabeStatus from ELBELORChargen where Mandant = @Mandant and Artikel = @Artikel AND AuspraegungID = @AuspraegungId AND Charge = @Charge), 0)
)";
      var param = new { item.Mandant, item.Artikel, item.AuspraegungId, item.Charge, FreigabeStatusNeu = (short)item.abaFreigabeStatus };

      conn.Execute(sql, param, trans);
    }
    #endregion private functions
  }
}
