/*
 * Loads the shift change setup that is valid on a given date, together with its rhythm entries,
 * and gives each entry a back reference to its setup.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.RENROZO
{
    public static class SchichtwechselData
    {
        public static SchichtwechselItem Get(IDbConnection conn, IDbTransaction trans, short manId, DateTime datum)
        {
            // A null GueltigVon or GueltigBis counts as open. Among several matches, the one with
            // the latest start wins, then the one with the earliest end, and open bounds are
            // ranked as the current server time.
            var selectSchichtwechsel = @"select top 1 * from abaSchichtwechsel s with (readuncommitted) where Mandant = @manId and isnull(GueltigVon, @datum) <= @datum and isnull(GueltigBis, @datum) >= @datum order by isnull(GueltigVon, GetDate()) desc, isnull(GueltigBis, GetDate()) asc";
            var item = conn.QueryFirstOrDefault<SchichtwechselItem>(selectSchichtwechsel, new { manId, datum }, trans);

            if (item == null)
                return null;

            // Rhythmus
            item.Rhythmus.AddRange(Get(conn, trans, manId, item.SchichtwechselID));
            item.Rhythmus.ForEach(r => r.Parent = item);

            return item;
        }

        public static List<SchichtwechselRhythmusItem> Get(IDbConnection conn, IDbTransaction trans, short manId, int schichtwechselId)
        {
            var selectRhythmus = "select ROW_NUMBER() OVER(ORDER BY SchichtwechselID) as ID, * from abaSchichtwechselRhythmus sr with (readuncommitted) where Mandant = @manId and SchichtwechselId = @schichtwechselId";

            var r = conn.Query<SchichtwechselRhythmusItem>(selectRhythmus, new { manId, schichtwechselId }, trans).ToList();
            // A stored weekday of 7 becomes 0, so it matches DayOfWeek.Sunday, which the lookups
            // in SchichtwechselItem compare against.
            r.ForEach(i => { if (i.Wochentag == 7) i.Wochentag = 0; });

            return r;
        }
    }
}
