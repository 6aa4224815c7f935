/*
 * Maintains the characteristics assigned to an article variant in abaArtikelAnalysenMerkmale,
 * where a row is keyed by Mandant, Artikelnummer, AuspraegungID and MerkmalID. Reads fetch all
 * rows of a variant with the three-part BaseClause and narrow them in memory, either to active
 * rows or to one MerkmalID. Writes bind the item's dynamic parameters to SqlBuilder statements
 * whose WHERE clause adds MerkmalID to BaseClause. ToChargeAnalyseItem combines an assignment with
 * its master entry from AnalyseMerkmalData into a new batch analysis row that is not yet saved.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Data.Common;

using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
  public static class ArtikelAnalyseMerkmalData
  {
    const string Table = "abaArtikelAnalysenMerkmale";

    /// <summary>
    /// Leaves out MerkmalID so that it selects every characteristic of one article variant.
    /// Single-row statements append the MerkmalID condition.
    /// </summary>
    const string BaseClause = "Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID";

    /// <summary>
    /// Joins to "Sollwert,ToleranzAbsolutMin,ToleranzAbsolutMax,Timestamp". Only the plain string
    /// columns are listed, not their Num, Text or Date variants.
    /// </summary>
    static readonly string SqlReadOnlyProperties = string.Join(",", new string[] { nameof(ArtikelAnalyseMerkmalItem.Sollwert), nameof(ArtikelAnalyseMerkmalItem.ToleranzAbsolutMin),
      nameof(ArtikelAnalyseMerkmalItem.ToleranzAbsolutMax), "Timestamp"});

    static string GetInsertStatement(IDbConnection connection, IDbTransaction transaction = null)
    {
      return SqlBuilder.GetSqlInsertString<ArtikelAnalyseMerkmalItem>(connection, transaction, Table, null, SqlReadOnlyProperties, true);
    }

    static string GetUpsertStatement(IDbConnection connection, IDbTransaction transaction = null)
    {
      return SqlBuilder.GetSqlUpsertString<ArtikelAnalyseMerkmalItem>(
        connection, transaction, Table, BaseClause + " and MerkmalID = @MerkmalID", null, SqlReadOnlyProperties, true);
    }

    static string GetUpdateStatement(IDbConnection connection, IDbTransaction transaction = null)
    {
      return SqlBuilder.GetSqlUpdateString<ArtikelAnalyseMerkmalItem>(
        connection, transaction, Table, BaseClause + " and MerkmalID = @MerkmalID", SqlReadOnlyProperties, true);
    }

    public static ArtikelAnalyseMerkmalItem Get(IDbConnection conn, IDbTransaction trans, short mandant, string artikelnummer, int auspraegungId, int merkmalId)
    {
      // Loads the whole variant without the active filter and picks the first row with the
      // requested MerkmalID, so an inactive assignment is still found. Returns null if none
      // matches.
      var items = Get(conn, trans, mandant, artikelnummer, auspraegungId, false);
      return items?.FirstOrDefault(m => m.MerkmalID == merkmalId);
    }
    public static IEnumerable<ArtikelAnalyseMerkmalItem> Get(IDbConnection conn, IDbTransaction trans, short mandant, string artikelnummer, int auspraegungId, bool aktiv)
    {
      var Items = conn.QueryWithUserFields<ArtikelAnalyseMerkmalItem>(
        $"select * from {Table} with (readuncommitted) where {BaseClause}",
        new { mandant, artikelnummer, auspraegungId },
        trans);
      // When aktiv is true, only active rows are kept. When it is false, all rows are returned,
      // active and inactive, not just the inactive ones. The Where filter runs lazily each time
      // the result is enumerated.
      return aktiv ? Items.Where(p => p.Aktiv) : Items;
    }

    public static void Insert(IDbConnection conn, IDbTransaction trans, ArtikelAnalyseMerkmalItem item)
    {
      // There is no Mandant check or ID generation here. The caller must set all four key parts,
      // including MerkmalID.
      conn.Execute(GetInsertStatement(conn), item.GetDynamicParameters(), trans);
    }

    public static void Update(IDbConnection conn, IDbTransaction trans, ArtikelAnalyseMerkmalItem item)
    {
      conn.Execute(GetUpdateStatement(conn), item.GetDynamicParameters(), trans);
    }

    

    public static void Upsert(IDbConnection conn, IDbTransaction trans, ArtikelAnalyseMerkmalItem item)
    {
      conn.Execute(GetUpsertStatement(conn), item.GetDynamicParameters(), trans);
    }
    public static void Delete(IDbConnection conn, IDbTransaction trans, ArtikelAnalyseMerkmalItem item)
    {
      // Matches the same four key columns as the update clause. Dapper reads the parameter values
      // directly from the item's properties.
      conn.Execute($"delete from {Table} where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and MerkmalID = @MerkmalID", item, trans);
    }
  }

  public class ArtikelAnalyseMerkmalItem : UserDefinedFieldEntityBase
  {
    public override string UserDefinedFieldsClassName => "abaAnalysenMerkmal";
    public short Mandant { get; set; }
    public string Artikelnummer { get; set; }
    public int MerkmalID { get; set; }
    public string Testmethode { get; set; }
    public short? AnalyseIntervall { get; set; }
    public short? AnalyseIntervallCounter { get; set; }
    public decimal? SollwertNum { get; set; }
    public decimal? ToleranzAbsolutMinNum { get; set; }
    public decimal? ToleranzAbsolutMaxNum { get; set; }
    public string SollwertText { get; set; }
    public string ToleranzAbsolutMinText { get; set; }
    public string ToleranzAbsolutMaxText { get; set; }
    public DateTime? SollwertDate { get; set; }
    public DateTime? ToleranzAbsolutMinDate { get; set; }
    public DateTime? ToleranzAbsolutMaxDate { get; set; }
    public bool? Vererbbar { get; set; }
    public bool? MDE { get; set; }
    public bool MitBelegdruck { get; set; }
    public int AuspraegungID { get; set; }
    public string ArtMerkmal { get; set; }
    public string Sollwert { get; set; }
    public string ToleranzAbsolutMin { get; set; }
    public string ToleranzAbsolutMax { get; set; }
    public short? AnalyseIntervallModus { get; set; }
    public short? PflichtwertModus { get; set; }
    public short? AnzeigeIndex { get; set; }
    public bool Aktiv { get; set; }
    public byte[] Timestamp { get; set; }

    public ChargeAnalyseItem ToChargeAnalyseItem(IDbConnection conn, IDbTransaction trans, short mandant, string charge)
    {
      // A zero MerkmalID means no characteristic is assigned, so there is nothing to copy and no
      // batch row is produced.
      if (MerkmalID == 0)
        return null;

      // The master lookup uses the mandant argument, not this item's Mandant. A missing master row
      // also yields null.
      var merkmal = AnalyseMerkmalData.Get(conn, trans, mandant, MerkmalID);
      if (merkmal == null)
        return null;

      // The target and tolerance values in all three typed forms, and the test method, come from
      // the article assignment; the name and group come from the master. AnalysenID stays 0, so
      // ChargeAnalyseData.Insert assigns one. The non-blank "EMPTY" reference passes Insert's
      // AnalysenReferenz check. Actual values stay unset, and StatusDatum is local time.
      return new ChargeAnalyseItem
      {
        Mandant = mandant,
        Artikelnummer = this.Artikelnummer,
        AuspraegungID = this.AuspraegungID,
        Charge = charge,
        MerkmalID = this.MerkmalID,
        MerkmalGruppe = merkmal.MerkmalGruppe,
        Bezeichnung = merkmal.Bezeichnung,
        Testmethode = this.Testmethode,
        IstwertOperator = "=",
        AnalysenReferenz = "EMPTY",
        ToleranzAbsolutMaxDate = this.ToleranzAbsolutMaxDate,
        ToleranzAbsolutMinDate = this.ToleranzAbsolutMinDate,
        SollwertDate = this.SollwertDate,
        ToleranzAbsolutMaxNum = this.ToleranzAbsolutMaxNum,
        ToleranzAbsolutMinNum = this.ToleranzAbsolutMinNum,
        SollwertNum = this.SollwertNum,
        ToleranzAbsolutMaxText = this.ToleranzAbsolutMaxText,
        ToleranzAbsolutMinText = this.ToleranzAbsolutMinText,
        SollwertText = this.SollwertText,
        StatusBearbeiter = "<System>",
        StatusDatum = DateTime.Now
      };
    }
  }
}
