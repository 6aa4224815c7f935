/*
 * Works out which serial numbers are in stock for an article variant by combining booked
 * storage-place stock with scanned mobile-device positions. GetBestand joins stored stock with
 * scans: scans with a positive effect add serial numbers, and scans with a negative effect remove
 * them. GetBestandPaged pages that combined result in memory. SerienNummerInBestand answers a yes
 * or no check without a storage place, and GetSeriennummerSperrgrund reads the latest block reason
 * for one serial number.
 */
using belnetor.Data;
using belnetor.Mde.Next.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{
    public static class SeriennummerData
    {
        /// <summary>
        /// Stored stock comes first, then scans are merged in. Serial numbers are compared
        /// case-insensitively through ToLower. For example, stock "ab1" with a +1 scan "AB1" stays
        /// a single entry, while a -1 scan "ab1" removes it from the result.
        /// </summary>
        public static IEnumerable<SeriennummerItem> GetBestand(IDbConnection conn, IDbTransaction? trans, short manId, int platzId, string artikel, int auspraegungId)
        {
            var query = "select b.Artikelnummer, b.AuspraegungID, s.Seriennummer from ELBELORLagerplatzbestaendeSerienNr s with (readuncommitted) " +
                        " inner join ELBELORLagerplatzbestaende b with (readuncommitted) on s.Mandant = b.Mandant and s.BestandsID = b.BestandsID " +
                        "where b.Mandant = @manId and b.Artikelnummer = @artikel and b.AuspraegungID = @auspraegungId and b.PlatzID = @platzId";

            var query_params = new
            {
                manId,
                artikel,
                auspraegungId,
                platzId
            };

            // ToList makes the stock list a mutable list, so scanned serial numbers can be
            // appended to it below.
            var sns = conn.Query<SeriennummerItem>(query, query_params, transaction: trans).ToList();

            //Scan
            query = " select  * from abaTmpMDEGescanntePositionen where Mandant = @manId and Artikelnummer = @artikel and AuspraegungID = @auspraegungId and LagerPlatzId = @platzId " +
                    "and isnull(Seriennummer, '') != ''";

            var query_params_gp = new
            {
                manId,
                platzId,
                artikel,
                auspraegungId
            };

            IEnumerable<GescanntePositionItem> gpos = conn.Query<GescanntePositionItem>(query, query_params_gp, transaction: trans);

            // A positive scan adds a serial number only when it is not already listed. This check
            // runs against the list as AddRange enumerates it, before any entries are added.
            sns.AddRange(
                gpos.Where(_ => _.BestandswirkungNotZero == 1 && !sns.Any(s => s.Seriennummer.ToLower() == _.Seriennummer.ToLower()))
                    .Select(a => new SeriennummerItem()
                    {
                        Artikelnummer = artikel,
                        AuspraegungId = auspraegungId,
                        Seriennummer = a.Seriennummer
                    }));


            // The removal filter is lazy, so it is applied each time the caller enumerates the
            // result.
            return
                sns
                .Where(_ => !gpos.Any(gp => gp.BestandswirkungNotZero == -1 && gp.Seriennummer.ToLower() == _.Seriennummer.ToLower()));
        }


        /// <summary>
        /// Pages are 1-based. Page 3 with pagesize 20 skips 40 items and takes 20. A null pagesize
        /// becomes 0, so the result is empty. A null page returns everything. Page 0 gives a
        /// negative skip, which LINQ treats as 0.
        /// </summary>
        public static IEnumerable<SeriennummerItem> GetBestandPaged(IDbConnection conn, IDbTransaction? trans, short manId, int platzId, string artikel, int auspraegungId, int? page, int? pagesize)
        {
            IEnumerable<SeriennummerItem> res = GetBestand(conn, trans, manId, platzId, artikel, auspraegungId);

            if (page.HasValue)
                res = res.Skip((page.Value - 1) * pagesize.GetValueOrDefault()).Take(pagesize.GetValueOrDefault());

            return res;
        }

        /// <summary>
        /// The check covers every storage place, because no platzId is used. It returns true on the
        /// first source that has a match: booked stock first, then scans with Bestandswirkung = 1.
        /// Negative scans are not taken into account here, unlike in GetBestand.
        /// </summary>
        public static bool SerienNummerInBestand(IDbConnection conn, IDbTransaction? trans, short manId, string artikel, int auspraegungId, string serienNr)
        {
            var query_params = new
            {
                manId,
                artikel,
                auspraegungId,
                serienNr
            };

            var query = "select b.Artikelnummer, b.AuspraegungID, s.Seriennummer from ELBELORLagerplatzbestaendeSerienNr s with (readuncommitted) " +
                        " inner join ELBELORLagerplatzbestaende b with (readuncommitted) on s.Mandant = b.Mandant and s.BestandsID = b.BestandsID " +
                        "where b.Mandant = @manId and b.Artikelnummer = @artikel and b.AuspraegungID = @auspraegungId and s.Seriennummer = @serienNr";

            // Here the serial number is compared with SQL equality, so case handling depends on
            // the database collation.
            if (conn.Query<SeriennummerItem>(query, query_params, transaction: trans).ToList().Any())
                return true;

            query = " select  * from abaTmpMDEGescanntePositionen where Mandant = @manId and Artikelnummer = @artikel and AuspraegungID = @auspraegungId and Seriennummer = @serienNr and Bestandswirkung = 1";

            if (conn.Query<GescanntePositionItem>(query, query_params, transaction: trans).Any())
                return true;

            return false;
        }


        public static SperrgrundItem? GetSeriennummerSperrgrund(IDbConnection conn, IDbTransaction? trans, short manId, string artikelnummer, int auspraegungId, string seriennummer)
        {
            // Rows are ordered by GesperrtDatum descending, so the newest entry wins. Bezeichnung
            // is filled only when IstGesperrt = -1; otherwise it is null while Sperrgrund is still
            // returned.
            var query = "select Sperrgrund, case when IstGesperrt = -1 then Bezeichnung else null end Bezeichnung from abaSeriennummernSperrgruende with (readuncommitted) where Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Seriennummer = @seriennummer order by GesperrtDatum desc";

            var query_params = new
            {
                manId,
                artikelnummer = artikelnummer.ToDbString(),
                auspraegungId,
                seriennummer = seriennummer.ToDbString()
            };


            // When no row matches, this returns null.
            return conn.QueryFirstOrDefault<SperrgrundItem>(query, query_params, transaction: trans);
        }
    }
}
