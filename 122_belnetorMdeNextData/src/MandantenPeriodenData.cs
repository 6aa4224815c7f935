/*
 * Loads a Mandant's accounting periods, ordered by year and period, into a shared static list and
 * maps a date to its accounting year. The list returned by Get is the static list itself, so a
 * later ResetCache or Get changes what callers hold.
 */
using System;
using System.Data;
using belnetor.Extensions.Data;
using Dapper;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class MandantenPeriodenData
    {
        private static readonly List<MandantenPeriodenItem> _mandantenPerioden = new List<MandantenPeriodenItem>();
        private static bool _mandantenPeriodenLoaded = false;

        public static void ResetCache() {
            _mandantenPeriodenLoaded = false;
            _mandantenPerioden.Clear();
        }

        public static IEnumerable<MandantenPeriodenItem> Get(IDbConnection conn, IDbTransaction trans, short manId) {
            if (_mandantenPeriodenLoaded) return _mandantenPerioden;
            // The list is cleared before it is refilled, so rows are not appended a second time.
            ResetCache();
            var sql = "select * from ELBELORMandantenPerioden where Mandant = @manId order by Jahr, Periode";
            _mandantenPerioden.AddRange(conn.Query<MandantenPeriodenItem>(sql, new { manId = manId }, trans));
            return _mandantenPerioden;
        }

        public static short GetManJahr(IDbConnection conn, IDbTransaction trans, short manId, DateTime date) {
            var perioden = Get(conn, trans, manId);
            // date.Date drops the time of day, and both bounds are inclusive. A date outside every
            // period falls back to its calendar year.
            var periode = perioden.FirstOrDefault(a => a.Beginn <= date.Date && a.Ende >= date.Date);
            return periode?.Jahr ?? (short)date.Year;
        }
    }
}
