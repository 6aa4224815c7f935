/*
 * Caches the period rows of one mandant in a static list and maps a date to the Jahr of the period
 * containing it. Once loaded, the same List instance is returned for any manId until ResetCache
 * clears it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using Dapper;

namespace belnetor.MdeNext.Data {
  public static class MandantenPeriodenData {
    private static readonly List<MandantenPeriodenItem> _mandantenPerioden = new();
    private static bool _mandantenPeriodenLoaded = false;

    public static void ResetCache() {
      _mandantenPeriodenLoaded = false;
      _mandantenPerioden.Clear();
    }

    public static IEnumerable<MandantenPeriodenItem> Get(IDbConnection conn, IDbTransaction trans, short manId) {
      if (_mandantenPeriodenLoaded) return _mandantenPerioden;

      string sql = "select * from ELBELORMandantenPerioden where Mandant = @manId order by Jahr, Periode";
      _mandantenPerioden.AddRange(conn.Query<MandantenPeriodenItem>(sql, new { manId }, transaction: trans));
      _mandantenPeriodenLoaded = true;
      return _mandantenPerioden;
    }

    public static short GetManJahr(IDbConnection conn, IDbTransaction trans, short manId, DateTime date) {
      var mandantenPerioden = Get(conn, trans, manId);

      // Bounds are inclusive and periods are tried in Jahr, Periode order; with no matching period
      // the calendar year of date is returned.
      return mandantenPerioden.FirstOrDefault(a => a.Beginn <= date && a.Ende >= date)?.Jahr ?? (short)date.Year;
    }


  }

}
