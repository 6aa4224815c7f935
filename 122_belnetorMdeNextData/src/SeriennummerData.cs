/*
 * Determines which serial numbers of an article variant count as on stock. It combines booked
 * storage-place stock with rows of abaTmpMDEGescanntePositionen. GetBestand merges both sources,
 * GetBestandPaged pages that merged list in memory, and SerienNummerInBestand checks a single
 * number. The merge compares serial numbers case-insensitively in memory, while the single-number
 * check compares them in SQL.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Mde.Next.Data
{
    public static class SeriennummerData
    {
        /// <summary>
        /// Starts from the serials booked at the given place. It adds scanned serials whose
        /// BestandswirkungNotZero is 1 and that are not already listed. It then drops every serial
        /// that a scanned row with BestandswirkungNotZero -1 names. Example: booked A and B, plus
        /// scans +C and -B, give A and C.
        /// </summary>
        public static IEnumerable<SeriennummerItem> GetBestand(IDbConnection conn, IDbTransaction trans, short manId, int platzId, string artikel, int auspraegungId)
        {
            var sql = "select b.Artikelnummer, b.AuspraegungID, s.Seriennummer " +
                      "from ELBELORLagerplatzbestaendeSerienNr s with (readuncommitted) " +
                      " inner join ELBELORLagerplatzbestaende b with (readuncommitted) on s.Mandant = b.Mandant and s.BestandsID = b.BestandsID " +
                      "where b.Mandant = @manId and b.Artikelnummer = @artikel and b.AuspraegungID = @auspraegungId and b.PlatzID = @platzId";
            var sns = conn.Query<SeriennummerItem>(sql, new { manId, artikel, auspraegungId, platzId }, trans).ToList(); 

            // Reads only scanned rows at the same place that have a non-empty serial.
            // Bestandswirkung is not filtered here because both signs are used below.
            sql = @" select * from abaTmpMDEGescanntePositionen where Mandant = @manId and Artikelnummer = @artikel and AuspraegungID = @auspraegungId and LagerPlatzId = @platzId and isnull(Seriennummer, '') != ''";
            var gpos = conn.Query<GescanntePositionItem>(sql, new { manId, platzId, artikel, auspraegungId }, trans);

            sns.AddRange(gpos.Where(_ => _.BestandswirkungNotZero == 1 
                && !sns.Exists( s => s.Seriennummer.ToLower() == _.Seriennummer.ToLower())).Select(a => new SeriennummerItem {Artikelnummer = artikel, AuspraegungId = auspraegungId, Seriennummer = a.Seriennummer}));
            // Returned lazily: the removal filter runs each time the result is enumerated.
            return sns.Where(_ => !gpos.Any(gp => gp.BestandswirkungNotZero == -1 && gp.Seriennummer.ToLower() == _.Seriennummer.ToLower()));
        }

        /// <summary>
        /// Pages are 1-based, so page 2 with pagesize 20 skips 20 rows and takes 20. Without a page
        /// the whole list is returned. A page given with a null pagesize gives Take(0), an empty
        /// result.
        /// </summary>
        public static IEnumerable<SeriennummerItem> GetBestandPaged(IDbConnection conn, IDbTransaction trans, short manId, int platzId, string artikel, int auspraegungId, int? page, int? pagesize)
        {
            var sns = GetBestand(conn, trans, manId, platzId, artikel, auspraegungId);
            if (page != null)
                sns = sns.Skip((page.GetValueOrDefault() - 1) * pagesize.GetValueOrDefault()).Take(pagesize.GetValueOrDefault());

            return sns;
        }

        /// <summary>
        /// Returns true if the serial is booked for the article variant at any storage place.
        /// Failing that, it returns true if a scanned row for it has Bestandswirkung 1. Unlike
        /// GetBestand, it does not filter by place and does not subtract scans with negative
        /// effect.
        /// </summary>
        public static bool SerienNummerInBestand(IDbConnection conn, IDbTransaction trans, short manId, string artikel, int auspraegungId, string serienNr)
        {            
            var sql = "select b.Artikelnummer, b.AuspraegungID, s.Seriennummer " +
                      "from ELBELORLagerplatzbestaendeSerienNr s with (readuncommitted) " +
                      " inner join ELBELORLagerplatzbestaende b with (readuncommitted) on s.Mandant = b.Mandant and s.BestandsID = b.BestandsID " +
                      "where b.Mandant = @manId and b.Artikelnummer = @artikel and b.AuspraegungID = @auspraegungId and s.Seriennummer = @serienNr";
            var sns = conn.Query<SeriennummerItem>(sql, new { manId, artikel, auspraegungId, serienNr }, trans).ToList();
            if (sns.Any())
                return true;

            sql = " select " +
                  " 	* " +
                  " from abaTmpMDEGescanntePositionen where Mandant = @manId and Artikelnummer = @artikel and AuspraegungID = @auspraegungId and Seriennummer = @serienNr and Bestandswirkung = 1";
            var gpos = conn.Query<GescanntePositionItem>(sql, new { manId, serienNr, artikel, auspraegungId }, trans);

            if (gpos.Any())
                return true;

            return false;
        }
    }
}
