/*
 * Reads the client's dated plan demands from abaDisPlan; Dapper maps each row by column name onto
 * a DisPlanItem, so the select list has to match the property names.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Disposition
{
    /// <summary>
    /// One dated demand of the plan (abaDisPlan) per article, variant and location.
    /// </summary>
    public class DisPlanItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Standort { get; set; }
        public DateTime Termin { get; set; }
        public decimal? MengeBasis { get; set; }
        public decimal? MengeBasisAufgeloest { get; set; }
    }

    public class DisPlanData
    {
        public static IEnumerable<DisPlanItem> GetAll(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Rows without Termin are left out, so the non-nullable Termin is always filled;
            // readuncommitted reads without waiting for other transactions' locks.
            var sql = @"select Mandant, Artikelnummer, AuspraegungId, Standort, Termin, MengeBasis, MengeBasisAufgeloest
from abaDisPlan with(readuncommitted) where Mandant = @manId and Termin is not null";

            // A commandTimeout of 0 lets the query run without a time limit.
            return conn.Query<DisPlanItem>(sql, new { manId = manId }, trans, commandTimeout: 0);
        }
    }
}
