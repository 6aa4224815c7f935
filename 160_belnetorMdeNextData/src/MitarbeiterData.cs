/*
 * Reads active employees of one tenant (Aktiv = -1), ordered by Nummer, either as a list
 * optionally narrowed by a case-insensitive user name, or as a single match by number or card
 * number.
 */
#nullable disable
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data;

public static class MitarbeiterData
{
  public static IEnumerable<MitarbeiterItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string userName)
  {
    var sql = "select * from ELBELORMitarbeiter where Mandant = @Mandant and Aktiv = -1 ";

    if (string.IsNullOrWhiteSpace(userName) == false)
      sql += " and lower(UserName) = lower(@userName)";
    sql += " order by Nummer";

    return conn.Query<MitarbeiterItem>(sql, new { Mandant = manId, userName }, transaction: trans);
  }

  public static MitarbeiterItem Get(IDbConnection conn, IDbTransaction trans, short manId, string nummer, List<string> kartennummern = null)
  {
    var sql = "select * from ELBELORMitarbeiter where Mandant = @Mandant and Aktiv = -1";
    string whr = "";
    // Number and card numbers are joined with OR. With neither given, the filter is dropped and
    // the first active employee by Nummer is returned. Card numbers are lower-cased before
    // binding, and Dapper expands the list for the IN clause.
    if (string.IsNullOrWhiteSpace(nummer) == false)
      whr += " lower(Nummer) = lower(@nummer)";
    if (kartennummern != null && kartennummern.Any())
      whr += " " + (string.IsNullOrWhiteSpace(whr) ? "" : " or ") + " lower(Kartennummer) in @kartennummern";
    if (string.IsNullOrWhiteSpace(whr) == false)
      sql += " and (" + whr + ")";

    sql += " order by Nummer";

    return conn.QueryFirstOrDefault<MitarbeiterItem>(sql, new { Mandant = manId, nummer, kartennummern = kartennummern?.Select(k => k?.ToLowerInvariant()).ToList() }, transaction: trans);
  }
}
