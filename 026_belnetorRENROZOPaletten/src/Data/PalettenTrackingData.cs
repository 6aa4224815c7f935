/*
 * Looks up the first stock-affecting tracking record of one pallet position and rebuilds the
 * quantity the position had at that point. GetFirstZugangItem finds the lowest TrackingID among
 * non-reversed events with LagerWirkung 1 for that position. The two public methods return either
 * just its MengeBasis or a full quantity position, including the charges and serials stored under
 * that same TrackingID.
 */
using belnetor.Shared;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.RENROZO.Paletten.Data
{
    public static class PalettenTrackingData
    {
        private class FirstZugangItem
        {
            public decimal? MengeBasis { get; set; }
            public int TrackingId { get; set; }
        }

        /// <summary>
        /// top 1 with order by TrackingID picks the earliest qualifying event, and
        /// QueryFirstOrDefault yields null when there is none.
        /// </summary>
        private static FirstZugangItem GetFirstZugangItem(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegjahr, int stId)
        {
            var sql = @"select top 1 te.TrackingId, tpp.MengeBasis 
from abaTrackingEvent te with(readuncommitted) 
inner join abaTrackingPalettenPos tpp with(readuncommitted)
  on te.Mandant = tpp.Mandant and te.TrackingID = tpp.TrackingID
where istReverced = 0 and LagerWirkung = 1 and te.Mandant = @manId and tpp.Versandeinheit = @versandeinheit and tpp.Belegjahr = @belegjahr and tpp.StId = @stId 
order by te.TrackingID";

            return Dapper.SqlMapper.QueryFirstOrDefault<FirstZugangItem>(conn, sql, new { manId, versandeinheit, belegjahr, stId }, trans);
        }

        public static decimal? GetFirstZugangMenge(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegjahr, int stId)
        {
            // Null both when no event exists and when its recorded MengeBasis is null.
            return GetFirstZugangItem(conn, trans, manId, versandeinheit, belegjahr, stId)?.MengeBasis;
        }

        public static MengePositionItem GetFirstZugangMengePosition(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegjahr, int stId)
        {
            var tmp = GetFirstZugangItem(conn, trans, manId, versandeinheit, belegjahr, stId);
            if (tmp == null)
                return null;

            // LagerPlatzId is fixed at 0 and a null MengeBasis becomes 0; no location is read from
            // the tracking data.
            var result = new MengePositionItem { LagerPlatzId = 0, MengeBasis = tmp.MengeBasis.GetValueOrDefault() };

            // Charge and serial rows are selected by the found TrackingId plus the full position
            // key, so only the snapshot of that one event is added.
            var sql = @"select Charge, Menge from abaTrackingPalettenPosChargen tppc with(readuncommitted) 
 where tppc.TrackingId = @trId and tppc.Mandant = @manId and tppc.Versandeinheit = @versandeinheit and tppc.Belegjahr = @belegjahr and tppc.StId = @stId 
";
            foreach (var charge in Dapper.SqlMapper.Query<ChargePositionItem>(conn, sql, new { trId = tmp.TrackingId, manId, versandeinheit, belegjahr, stId }, trans))
            {
                result.Chargen.Add(charge);
            }

            sql = @"select Seriennummer from abaTrackingPalettenPosSerienNr tpps with(readuncommitted) 
 where tpps.TrackingId = @trId and tpps.Mandant = @manId and tpps.Versandeinheit = @versandeinheit and tpps.Belegjahr = @belegjahr and tpps.StId = @stId 
";
            foreach (var seriennummer in Dapper.SqlMapper.Query<SeriennummerPositionItem>(conn, sql, new { trId = tmp.TrackingId, manId, versandeinheit, belegjahr, stId }, trans))
            {
                result.Seriennummern.Add(seriennummer);
            }

            return result;
        }
    }
}
