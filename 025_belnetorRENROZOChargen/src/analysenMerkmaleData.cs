/*
 * Reads and writes rows of the analysis-characteristic master table abaAnalysenMerkmale, where
 * Mandant and MerkmalID identify a row. Insert, update and upsert get their SQL from SqlBuilder
 * based on the AnalyseMerkmalItem properties and bind the item's own dynamic parameters, so the
 * item class defines the column set. Insert and upsert reject a zero Mandant. They also fill a
 * zero MerkmalID with a new number from ChargeDataFunctions.GetChargenTan before writing.
 */
using Dapper;
using System;
using System.Data;
using System.Linq;
using System.Data.Common;

using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
  public static class AnalyseMerkmalData
  {
    const string Table = "abaAnalysenMerkmale";

    const string Clause = "Mandant = @Mandant AND MerkmalID = @MerkmalID";

    /// <summary>
    /// Passed as the read-only property list to each SqlBuilder call below.
    /// </summary>
    const string SqlReadOnlyProperties = "Timestamp";

    static string GetInsertStatement(IDbConnection connection, IDbTransaction transaction = null)
    {
      return SqlBuilder.GetSqlInsertString<AnalyseMerkmalItem>(connection, transaction, Table, null, SqlReadOnlyProperties, true);
    }

    static string GetUpsertStatement(IDbConnection connection, IDbTransaction transaction = null)
    {
      return SqlBuilder.GetSqlUpsertString<AnalyseMerkmalItem>(connection, transaction, Table, Clause, null, SqlReadOnlyProperties, true);
    }

    static string GetUpdateStatement(IDbConnection connection, IDbTransaction transaction = null)
    {
      return SqlBuilder.GetSqlUpdateString<AnalyseMerkmalItem>(connection, transaction, Table, Clause, SqlReadOnlyProperties, true);
    }

    public static AnalyseMerkmalItem Get(IDbConnection conn, IDbTransaction trans, short mandant, int merkmalId)
    {
      // The readuncommitted hint lets this read see rows from transactions that are not yet
      // committed. Returns null when no row matches.
      return conn.QueryWithUserFieldsFirstOrDefault<AnalyseMerkmalItem>(
        $"select * from {Table} with (readuncommitted) where {Clause}",
        new { mandant, merkmalId },
        trans);
    }

    public static void Insert(IDbConnection conn, IDbTransaction trans, AnalyseMerkmalItem item)
    {
      if (item.Mandant == 0)
        throw new ApplicationException("Mandant ist leer.");

      // A zero MerkmalID means the item has no ID yet. A new one is drawn per table and Mandant
      // and written back into the item, so the caller sees the ID after the call.
      if (item.MerkmalID == 0)
        item.MerkmalID = ChargeDataFunctions.GetChargenTan(conn, trans, Table, item.Mandant);

      conn.Execute(GetInsertStatement(conn), item.GetDynamicParameters(), trans);
    }

    public static void Update(IDbConnection conn, IDbTransaction trans, AnalyseMerkmalItem item)
    {
      // Unlike Insert and Upsert, there is no Mandant check or ID generation here; the item's key
      // as given selects the row.
      conn.Execute(GetUpdateStatement(conn), item.GetDynamicParameters(), trans);
    }

    

    public static void Upsert(IDbConnection conn, IDbTransaction trans, AnalyseMerkmalItem item)
    {
      if (item.Mandant == 0)
        throw new ApplicationException("Mandant ist leer.");

      if (item.MerkmalID == 0)
        item.MerkmalID = ChargeDataFunctions.GetChargenTan(conn, trans, Table, item.Mandant);

      conn.Execute(GetUpsertStatement(conn), item.GetDynamicParameters(), trans);
    }

    public static void Delete(IDbConnection conn, IDbTransaction trans, AnalyseMerkmalItem item)
    {
      Delete(conn, trans, item.Mandant, item.MerkmalID);
    }

    public static void Delete(IDbConnection conn, IDbTransaction trans, short mandant, int merkmalId)
    {
      var parameters = new { mandant, merkmalId };
      conn.Execute(
        $"DELETE FROM {Table} WHERE {Clause}", parameters, trans);
    }
  }

  public class AnalyseMerkmalItem : UserDefinedFieldEntityBase
  {
    /// <summary>
    /// The article and batch analysis items use the same user-field class name.
    /// </summary>
    public override string UserDefinedFieldsClassName => "abaAnalysenMerkmal";

    public AnalyseMerkmalItem()
    {
      // Every new item carries these values until loaded columns or the caller overwrite them.
      Nullable = true;
      Aktiv = -1;
      MitBelegdruck = true;
      MDE = 0;
    }
    public short Mandant { get; set; }
    public int MerkmalID { get; set; }
    public string Bezeichnung { get; set; }
    public int? MerkmalGruppe { get; set; }
    public string Testmethode { get; set; }
    public short? Aktiv { get; set; }
    public short? Nks { get; set; }
    public UserDefinedFieldTypEnum? Type { get; set; }
    public int? Size { get; set; }
    public ChargenAnalysenEnum.AnalysenComboboxModes? ComboBoxMode { get; set; }
    public string ComboBoxSource { get; set; }
    public bool ComboBoxLimitToList { get; set; }
    public bool Nullable { get; set; }
    public int? AnzeigeIndex { get; set; }
    public bool MitProbenPalette { get; set; }
    public bool MitProbenQuelle { get; set; }
    public bool IstBewertungRelativ { get; set; }
    public short? MDE { get; set; }
    public bool MitBelegdruck { get; set; }
    public byte[] Timestamp { get; set; } 
  }
}
