/*
 * Reads and writes serial number rows in abaSeriennummern and, for newly written rows, adds an
 * initial release status tracking entry. Every query builds its WHERE clause through
 * GetClauseabaSeriennummern, which always filters on Mandant, Artikelnummer and AuspraegungId and
 * adds the serial number only when it is not blank. The parameters Mandant, Artikelnummer,
 * AuspraegungId and Seriennummer are bound by name. Write methods normalise items with
 * AddMissingDetails first and use SeriennummerExists to decide when tracking is written, all
 * inside the caller's transaction.
 */
namespace belnetor.Shared.Data
{
  using System;
  using System.Data;
  using System.Collections.Concurrent;
  using System.Collections.Generic;
  using System.Linq;
  using Dapper;
  using NLog;

  using belnetor.Shared.Data.Data;

  public static class SeriennummerData
  {
    /// <summary>
    /// Timestamp is the only property list passed to the statement builders, with no
    /// schema-dependent additions as for batches.
    /// </summary>
    private const string ReadonlyProperties = "Timestamp";

    #region Get
    public static SeriennummerItem GetSeriennummer(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string seriennummer)
    {
      // A blank serial number drops the Seriennummer filter, so the query matches all serial
      // numbers of the article variant.
      var sql = $"select * from abaSeriennummern with (readuncommitted) where " + GetClauseabaSeriennummern(seriennummer);
      var param = new
      {
        Mandant = manId,
        Artikelnummer = artikelnummer,
        AuspraegungId = auspraegungId,
        Seriennummer = seriennummer,
      };

      return conn.QueryWithUserFieldsFirstOrDefault<SeriennummerItem>(sql, param, trans);
    }
    #endregion Get

    #region GetAll
    public static IEnumerable<SeriennummerItem> GetSeriennummern(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string[] seriennummern)
    {
      // Null entries are removed; an empty or null array leaves out the filter and returns every
      // serial number of the article variant.
      if (seriennummern != null && seriennummern.Contains(null)) seriennummern = seriennummern.Where(p => p != null).ToArray();
      string clause = GetClauseabaSeriennummern();
      if (seriennummern?.Length > 0)
      {
        // Dapper expands the array into one parameter per entry.
        clause += " and Seriennummer in @Seriennummer";
      }

      var sql = $"select * from abaSeriennummern with (readuncommitted) where " + clause;
      var param = new
      { 
        Mandant = manId,
        Artikelnummer = artikelnummer,
        AuspraegungId = auspraegungId,
        Seriennummer = seriennummern
      };

      return conn.QueryWithUserFields<SeriennummerItem>(sql, param, trans);
    }

    public static IEnumerable<SeriennummerItem> GetSeriennummernByCharge(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string charge)
    {
      // Adds a Charge filter to the base clause, so only serial numbers assigned to that batch are
      // returned.
      var sql = $"select * from abaSeriennummern with (readuncommitted) where " + GetClauseabaSeriennummern() + " and Charge = @charge";
      var param = new { Mandant = manId, Artikelnummer = artikelnummer, AuspraegungId = auspraegungId, Charge = charge };

      return conn.QueryWithUserFields<SeriennummerItem>(sql, param, trans);
    }

    public static DateTime? GetVerfallsdatum(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string seriennummer)
    {
      var sql = $"select Verfallsdatum from abaSeriennummern with (readuncommitted) where " + GetClauseabaSeriennummern(seriennummer);
      var param = new
      {
        Mandant = manId,
        Artikelnummer = artikelnummer,
        AuspraegungId = auspraegungId,
        Seriennummer = seriennummer,
      };

      // No row and a null date both give null.
      return conn.ExecuteScalar<DateTime?>(sql, param, trans);
    }

    public static FreigabeStatus GetFreigabeStatus(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string seriennummer)
    {
      // Unlike batches there is no schema check here: the abaFreigabeStatus column is always read.
      var sql = $"select abaFreigabeStatus from abaSeriennummern with (readuncommitted) where " + GetClauseabaSeriennummern(seriennummer);
      var param = new
      {
        Mandant = manId,
        Artikelnummer = artikelnummer,
        AuspraegungId = auspraegungId,
        Seriennummer = seriennummer,
      };

      // With no matching row, ExecuteScalar yields 0, which is cast to FreigabeStatus as is.
      return (FreigabeStatus)conn.ExecuteScalar<int>(sql, param, trans);
    }

    public static bool SeriennummerExists(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string seriennummer)
    {
      var sql = $"select 1 from abaSeriennummern with (readuncommitted) where " + GetClauseabaSeriennummern(seriennummer);
      var param = new
      {
        Mandant = manId,
        Artikelnummer = artikelnummer,
        AuspraegungId = auspraegungId,
        Seriennummer = seriennummer,
      };

      // True only when a row matches; no row gives false.
      return conn.ExecuteScalar<bool>(sql, param, trans);
    }
    #endregion GetAll

    #region Insert, Upsert
    public static void Insert(IDbConnection conn, IDbTransaction trans, IEnumerable<SeriennummerItem> items)
    {
      if (items == null || !items.Any()) return;

      // Built once from the first item and reused; each item binds only its own values.
      var sql = items.First().GetSqlInsertString("abaSeriennummern", null, ReadonlyProperties, false);

      foreach (var item in items)
      {
        // Normalises the caller's item in place before binding.
        AddMissingDetails(item);
        conn.Execute(sql, item.GetDynamicParameters(), trans);
      }
    }

    public static void Upsert(IDbConnection conn, IDbTransaction trans, IEnumerable<SeriennummerItem> items)
    {
      if (items == null || !items.Any()) return;

      foreach (var item in items)
      {
        // isInsert is true when the row did not exist before the upsert. It
        // must be read before Execute, because afterwards the row always exists.
        var sql = item.GetSqlUpsertString("abaSeriennummern", GetClauseabaSeriennummern(item.Seriennummer), null, ReadonlyProperties, false);
        AddMissingDetails(item);
        var isInsert = !SeriennummerExists(conn, trans, item.Mandant, item.Artikelnummer, item.AuspraegungId, item.Seriennummer);
        conn.Execute(sql, item.GetDynamicParameters(), trans);

        // Tracking is only written for rows newly created by the upsert. The tracking method also
        // skips when an entry with the same status is already there.
        if (isInsert)
        {
          InsertInitialSeriennummernTracking(conn, trans, item);
        }
      }
    }

    public static void InsertIfNotExists(IDbConnection conn, IDbTransaction trans, IEnumerable<SeriennummerItem> items)
    {
      if (items == null || !items.Any()) return;  
      
      var firstItem = items.First();
      foreach (var item in items)
      {
        AddMissingDetails(item);

        // Statement text from the first item, clause and parameters from the current item.
        var sql = firstItem.GetSqlInsertIfNotExistsString("abaSeriennummern", GetClauseabaSeriennummern(item.Seriennummer), null, ReadonlyProperties, false);
        conn.Execute(sql, item.GetDynamicParameters(), trans);

        // isInsert is true whenever the row exists afterwards, new or old; duplicates are held off
        // only by the tracking method's own check.
        var isInsert = SeriennummerExists(conn, trans, item.Mandant, item.Artikelnummer, item.AuspraegungId, item.Seriennummer);
        if (!isInsert)
        {
          // Ausprägung existierte nicht? Dann handelt es sich um eine falsche Ausprägung. Keine weitere Aktion notwendig.
          continue;
        }

        InsertInitialSeriennummernTracking(conn, trans, item);
      }
    }

    public static SeriennummerItem Create(IDbConnection conn, IDbTransaction transaction, short manId, string artikel, int auspraegungId, string seriennummer, DateTime? verfallsdatum, string charge)
    {
      // Builds an unsaved item with the placeholder Langtext "." that AddMissingDetails also uses.
      var newItem = new SeriennummerItem
      {
        Mandant = manId,
        Seriennummer = seriennummer,
        Artikelnummer = artikel,
        AuspraegungId = auspraegungId,
        Verfallsdatum = verfallsdatum,
        Charge = charge,
        Langtext = ".",
      };
      
      // SDDEV-13860 anfügen der UserDefinedFields an das objekt
      newItem.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, transaction, newItem.UserDefinedFieldsClassName);

      return newItem;
    }
    #endregion Insert/ 

    #region private functions
    private static string GetClauseabaSeriennummern(string seriennummer = null)
    {
      // E.g. serial number "SN-1" gives the three base conditions plus Seriennummer =
      // @Seriennummer; null or whitespace gives only the three.
      return $"Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungId = @AuspraegungId " + (!string.IsNullOrWhiteSpace(seriennummer) ? " and Seriennummer = @Seriennummer" : "");
    }

    private static void AddMissingDetails(SeriennummerItem item)
    {
      // A null date is checked as DateTime.MinValue; any date failing IsSageValidDateTime is
      // stored as null.
      if (!item.Verfallsdatum.GetValueOrDefault().IsSageValidDateTime())
      {
        item.Verfallsdatum = null;
      }

      // Blank texts become ".".
      if (item.Langtext == null || string.IsNullOrWhiteSpace(item.Langtext)) item.Langtext = ".";
    }

    private static bool SeriennummerFreigabeStatusTrackingExists(IDbConnection conn, IDbTransaction trans, short manId, string artikel, int auspraegungId, string seriennummer, short freigabeStatus)
    {
      // Counts as tracked only when an entry with the same new status exists, so an earlier entry
      // with another status does not block a new one.
      var sql =
@"SELECT 1
  FROM abaSeriennummernFreigabeStatusTracking WITH (readuncommitted)
WHERE Mandant = @Mandant
  AND Artikelnummer = @artikel 
  AND AuspraegungId = @AuspraegungId
  AND Seriennummer = @seriennummer 
  AND FreigabeStatusNeu = @freigabeStatus
ORDER BY RecordId DESC";
      var param = new { Mandant = manId, artikel, auspraegungId, seriennummer, freigabeStatus };

      return conn.ExecuteScalar<bool>(sql, param, trans);
    }

    private static void InsertInitialSeriennummernTracking(IDbConnection conn, IDbTransaction trans, SeriennummerItem item)
    {
      // Skipped entirely when the tracking table does not exist in the schema.
      if (!DataSchemaHelper.ObjectExists(conn, trans, "abaSeriennummernFreigabeStatusTracking"))
        return;

      // The item's current status is both the duplicate key and the FreigabeStatusNeu written,
      // cast to short.
      if (SeriennummerFreigabeStatusTrackingExists(conn, trans, item.Mandant, item.Artikelnummer, item.AuspraegungId, item.Seriennummer, (short)item.abaFreigabeStatus)) 
        return;

      // StatusDatum is the server time from GetDate(); the previous status is read from the serial
      // number row at insert time and falls back to 0 when no row matches.
      var sql =
@"INSERT INTO abaSeriennummernFreigabeStatusTracking (Mandant, Artikelnummer, AuspraegungId, Seriennummer, FreigabeStatusNeu, StatusDatum, FreigabeStatus) VALUES 
(
  @Mandant
, @Artikelnummer
, @AuspraegungId
, @Seriennummer
, @FreigabeStatusNeu
, GetDate()
, isnull((select top 1 abaFreigabeStatus from abaSeriennummern where Mandant = @Mandant and Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungId AND Seriennummer = @Seriennummer), 0)
)";
      var param = new { item.Mandant, item.Artikelnummer, item.AuspraegungId, item.Seriennummer, FreigabeStatusNeu = (short)item.abaFreigabeStatus };

      conn.Execute(sql, param, trans);
    }
    #endregion private functions
  }
}
