/*
 * Projects future stock per article key for one Mandant and replaces the rows of
 * abaDisLagerbestandZukunft with the result. CalculateParallel reads current stock, dated
 * movements and the article list, then feeds the articles from a background task into a parallel
 * loop. There each article starts from its stock, optionally drops expired batches, and applies
 * its movements in date order, recording the balance after each. Results gather in concurrent bags
 * and are written only after the loop ends, so every database call runs on the calling thread in
 * the given transaction.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Disposition.Bestand
{
    class LagerbestandZukunft
    {        

        IEnumerable<ArtikelStatisticItem> GetArtikeln(IDbConnection conn, IDbTransaction trans, short manId)
        {

            // distinct also includes PlanOffenVergangenheit, so one article key can appear more
            // than once if that value differs; CalculateParallel keeps one row per key.
            var sql = @"select distinct Artikelnummer, AuspraegungId, Standort, PlanOffenVergangenheit from abaDisArtikelStatistik with (readuncommitted) where Mandant = @manId";

            return conn.Query< ArtikelStatisticItem >(sql, new { manId = manId }, trans);
        }

        /// <summary>
        /// Plan quantities from abaDisPlan enter negated, with null counted as 0. Rows from
        /// abavwDisBewegungenGemeinsam enter only if their quantity is positive or their Type is
        /// 70. All are summed per key and Termin. Example: a plan of 10 plus an auto quantity of 5
        /// gives -15, and a receipt of 20 on the same Termin nets to 5.
        /// </summary>
        IEnumerable<BewegungsItem> GetBewegungen(IDbConnection conn, IDbTransaction trans, short manId)
        {

            var sql = @"select Mandant, Artikelnummer, AuspraegungId, Standort, Termin, sum(MengeBasis) MengeBasis 
 from 
 (
 select dp.Mandant, dp.Artikelnummer, dp.AuspraegungId, dp.Standort, dp.Termin, -1 * (isnull(dp.MengeBasis, 0) + isnull(dp.MengeBasisAutoDispo, 0)) as MengeBasis
from abaDisPlan dp with(readuncommitted) where dp.Mandant = @manId 

union all 

 select b.Mandant, b.Artikelnummer, b.AuspraegungID, b.Standort, Bewegungsdatum as Termin, MengeBasis as MengeBasis 
 from abavwDisBewegungenGemeinsam b 
 where b.Mandant = @manId and(b.MengeBasis > 0 or b.Type = 70) 
 ) v 
 group by Mandant, Artikelnummer, AuspraegungId, Standort, Termin";

            return conn.Query<BewegungsItem>(sql, new { manId = manId }, trans);
        }

        static void BulkInsertLagerbestandZukunft(IDbConnection conn, IDbTransaction trans, short mandant, IEnumerable<LagerbestandZukunftItem> items)
        {
            // Only a SqlConnection supports the bulk insert. Any other connection throws before
            // the delete, so the table stays untouched.
            var sqlconn = conn as System.Data.SqlClient.SqlConnection;
            if (sqlconn == null) throw new System.NotSupportedException("Only SqlConnection Supported");
            // Replaces the whole projection for the Mandant; the delete and the bulk insert both
            // run in the transaction.
            conn.Execute("delete from abaDisLagerbestandZukunft where Mandant = @mandant", new { mandant = mandant }, trans);
            sqlconn.BulkInsert("abaDisLagerbestandZukunft", items, null, 0, trans as System.Data.SqlClient.SqlTransaction);            
        }

        /// <summary>
        /// Must produce the same text as BewegungsItem.Key, or movements would not be found.
        /// Lowercasing makes lookups ignore case, e.g. A1, 3, Lager gives a1:3:lager.
        /// </summary>
        private string ArtikelStandortKey(string artikelnummer, int auspraegungId, string standort)
        {
            return String.Format("{0}:{1}:{2}", artikelnummer, auspraegungId, standort).ToLower();
        }

        public void CalculateParallel(IDbConnection conn, IDbTransaction trans, short manId)
        {
            DateTime start = DateTime.Now;
            AusfuerungsZeitenData.LogStart(conn, trans, manId, "abaDisLagerbestandZukunft");
            // Only the first stock row per key is kept, so further rows for the same key are not
            // added up.
            var lagerbestaende = 
                DisBestandData.Get(conn, trans, manId)
                .GroupBy(a => new { a.Artikelnummer, a.AuspraegungID, a.Standort })
                .ToDictionary(a => ArtikelStandortKey(a.Key.Artikelnummer, a.Key.AuspraegungID, a.Key.Standort), a => a.First());


            var bewegungen = GetBewegungen(conn, trans, manId)
                            .GroupBy(a => a.Key)
                            .ToDictionary(a => a.Key, a => a.ToList());

            // The article list drives the loop. Stock or movements whose key is missing here are
            // never projected.
            var artikeln =
                GetArtikeln(conn, trans, manId)
                .GroupBy(a => ArtikelStandortKey(a.Artikelnummer, a.AuspraegungId, a.Standort))
                .Select(g => g.First());

            var artikelqueue = new BlockingCollection<ArtikelStatisticItem>();

            var lbZukunft = new ConcurrentBag<LagerbestandZukunftItem>();
            var mhdVerfall = new ConcurrentBag<MHDVerfallItem>();

            // Read once before the loop, with nein as the default. Only the lowercased value ja
            // enables the removal of expired batches.
            string mhdAusschliessen = MandantPropertyManager.GetValue(conn, trans, manId, 250200528, "nein").ToLower();
            
            int maxTasks = Environment.ProcessorCount * 5;

            Task.Run(() =>
            { 
                foreach (var a in artikeln)
                {
                    artikelqueue.Add(a);
                }
                // Without this the consuming enumeration would keep waiting and ForAll would never
                // return.
                artikelqueue.CompleteAdding();
            });

            // NotBuffered lets workers pick up articles as soon as they are queued. ForAll blocks
            // until all of them are done, so the bags are complete afterwards.
            artikelqueue.GetConsumingEnumerable().AsParallel()
            .WithDegreeOfParallelism(maxTasks)
            .WithMergeOptions(ParallelMergeOptions.NotBuffered)
            .ForAll(
                new Action<ArtikelKeyItem>(
                    (a) =>
                    {
                        DebugStopwatch kLockConfSw = new DebugStopwatch();
                        kLockConfSw.Start();

                        // Keys in artikeln are unique, so no two workers change the same
                        // DisBestandItem. An article without stock starts at 0.
                        DisBestandItem bestand =
                            lagerbestaende.ContainsKey(ArtikelStandortKey(a.Artikelnummer, a.AuspraegungId, a.Standort)) ?
                                lagerbestaende[ArtikelStandortKey(a.Artikelnummer, a.AuspraegungId, a.Standort)] :
                                new DisBestandItem { Artikelnummer = a.Artikelnummer, AuspraegungID = a.AuspraegungId, Standort = a.Standort, BestandBasis = 0.0m };

                        List<BewegungsItem> mengen =
                            bewegungen.ContainsKey(ArtikelStandortKey(a.Artikelnummer, a.AuspraegungId, a.Standort)) ?
                                bewegungen[ArtikelStandortKey(a.Artikelnummer, a.AuspraegungId, a.Standort)] :
                                new List<BewegungsItem>();

                        // Batches expired before today leave first, so the today row below already
                        // excludes them.
                        if (mhdAusschliessen == "ja")
                        {
                            IEnumerable<MHDVerfallItem> mhds = bestand.ClearVerfalle(DateTime.Today);
                            foreach (var mhd in mhds) mhdVerfall.Add(mhd);
                        }

                        // When a movement falls on today, the loop below writes that day's row
                        // after applying it. This row is skipped then, so today does not get two
                        // rows.
                        if (!mengen.Any(i => i.Termin.Date == DateTime.Today.Date)) lbZukunft.Add(new LagerbestandZukunftItem
                        {
                            Mandant = manId,
                            Artikelnummer = a.Artikelnummer,
                            AuspraegungID = a.AuspraegungId,
                            Standort = a.Standort,
                            Datum = DateTime.Today,
                            MengeBasis = bestand.BestandBasis,
                        });

                        // Movements apply oldest first, past dates included, and each is followed
                        // by its running balance. Example: stock of 50, then -20 and +10, gives
                        // rows of 30 and 40.
                        foreach (var bs in mengen.OrderBy(p => p.Termin))
                        {
                            if (mhdAusschliessen == "ja")
                            {
                                // Expiry up to each movement date runs before the movement, so a
                                // withdrawal never takes from batches that have already expired.
                                // Removed batches are not counted again.
                                foreach (var mhd in bestand.ClearVerfalle(bs.Termin))
                                {
                                    mhdVerfall.Add(mhd);
                                }
                            }

                            bestand.AddMenge(bs.Termin, bs.MengeBasis);

                            lbZukunft.Add(new LagerbestandZukunftItem
                            {
                                Mandant = manId,
                                Artikelnummer = a.Artikelnummer,
                                AuspraegungID = a.AuspraegungId,
                                Standort = a.Standort,
                                Datum = bs.Termin,
                                MengeBasis = bestand.BestandBasis,
                            });
                        }
                       
                        kLockConfSw.Stop();
                    })
            );

            // Rows whose date fails IsSageValidDateTime are only counted in the log memo and are
            // left out of the insert.
            var invalidData = lbZukunft.Where(p => !p.Datum.IsSageValidDateTime());
            if (invalidData.Count() > 0)
                AusfuerungsZeitenData.LogMemo(conn, trans, manId, "abaDisLagerbestandZukunft", start, String.Format("Es existieren Lagerbestand-Zukunft-Daten ohne gültigen Termin. (Anzahl: {0})", invalidData.Count()));

            BulkInsertLagerbestandZukunft(conn, trans, manId, lbZukunft.Where(p => p.Datum.IsSageValidDateTime()));

            foreach (var mhd in mhdVerfall) MHDVerfallData.Upsert(conn, trans, mhd);

            AusfuerungsZeitenData.LogEnde(conn, trans, manId, "abaDisLagerbestandZukunft", start);
        }
    }

    /// <summary>
    /// Movement row from GetBewegungen. Key matches ArtikelStandortKey, so movements group under
    /// the same keys as stock and articles.
    /// </summary>
    class BewegungsItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Standort { get; set; }
        public DateTime Termin { get; set; }
        public string Key { get { return String.Format("{0}:{1}:{2}", Artikelnummer, AuspraegungId, Standort).ToLower(); } }
        public decimal MengeBasis { get; set; }
    }
}
