/*
 * Reads sales and purchase documents of a Mandant from the database. The static GetBelege
 * overloads fill shared SQL templates and return document ids. GetBelegVerkauf and GetBelegEinkauf
 * load single document entities through static dictionaries that the whole process shares, and
 * further static helpers read or update single document fields. The only instance state is a
 * semaphore manager: GetBeleg can take a semaphore for a document before loading it as a Beleg,
 * and Dispose disposes that manager.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Telrirel.Properties;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Data;
using JetBrains.Annotations;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Integration.Telrirel
{
    public class AbfBelegDataProvider : IDisposable
    {
        /// <summary>
        /// Keyed only by BelId, not by Mandant, so an entry of another client with the same BelId is replaced on lookup.
        /// Plain Dictionary, not synchronized.
        /// </summary>
        private static readonly Dictionary<int, VKBelegeItem> BelegeVerkauf = new Dictionary<int, VKBelegeItem>();
        /// <summary>
        /// Same cache scheme as BelegeVerkauf, for purchase documents.
        /// </summary>
        private static readonly Dictionary<int, EKBelegeItem> BelegeEinkauf = new Dictionary<int, EKBelegeItem>();
        /// <summary>
        /// {0} receives "EK" or "VK" to pick the table pair, and {1} receives one of the clauses
        /// below. The inner join drops documents whose Belegkennzeichen has no matching Belegarten
        /// row, and ids come back in ascending order.
        /// </summary>
        private const string _belegSql = "select b.BelId from ELBELOR{0}Belege b with (readuncommitted)  inner join ELBELOR{0}Belegarten ba with (readuncommitted) on b.Belegkennzeichen = ba.Kennzeichen  where b.Mandant = @manId {1} order by b.BelId";
        /// <summary>
        /// Recursive CTE: the anchor selects the rows matched by clause {1}, and each step adds the
        /// row whose BelID equals the previous row's ReferenzBelID. The result is a document plus
        /// its chain of referenced predecessors, ids descending, with no join to Belegarten.
        /// Example: if 2 references 1, starting at 2 yields 2, 1.
        /// </summary>
        private const string _belegRekursivSql = "with Belege(Mandant, BelID, ReferenzBelID, Belegkennzeichen, Belegart) as ( select Mandant, BelID, ReferenzBelID, Belegkennzeichen, Belegart from ELBELOR{0}Belege b with(readuncommitted) where b.Mandant = @manId {1} union all select b.Mandant, b.BelID, b.ReferenzBelID, b.Belegkennzeichen, b.Belegart from ELBELOR{0}Belege b with (readuncommitted) inner join Belege on b.Mandant = Belege.Mandant and b.BelID = Belege.ReferenzBelID) select BelID from Belege order by BelID desc";
        /// <summary>
        /// Each clause ends with a {0} slot that takes one extra condition, such as the
        /// Belegkennzeichen filter, or an empty string.
        /// </summary>
        private const string _belegBelegClause = "and b.BelID = @referenzBelId {0}";
        private const string _belegReferenzBelegClause = "and b.ReferenzBelID = @referenzBelId {0}";
        private const string _belegBelegjahrBelegnummerClause = "and b.Belegjahr = @belegjahr and b.Belegnummer = @belegnummer {0}";

        /// <summary>
        /// Returns the documents that reference referenzBelId directly.
        /// </summary>
        public static IEnumerable<int> GetBelege(Mandant man, int referenzBelId, Erfassungsart erfassungsart)
        {
            return GetBelege(man, referenzBelId, erfassungsart, false);
        }

        public static IEnumerable<int> GetBelege(Mandant man, int referenzBelId, Erfassungsart erfassungsart, bool rekursiv)
        {
            // Zero means no reference, so no query is run.
            if (referenzBelId == 0)
                return Enumerable.Empty<int>();

            // Only Bestellung selects the EK tables; every other Erfassungsart reads VK.
            string belegBereich = erfassungsart == Erfassungsart.Bestellung ? "EK" : "VK";
            if (rekursiv)
            {
                // The anchor clause matches BelID, not ReferenzBelID, so the walk starts at the
                // document itself and moves towards the documents it references.
                var sql = string.Format(_belegRekursivSql, belegBereich, string.Format(_belegBelegClause, ""));
                return man.MainDevice.Query<int>(sql, new {manId = man.Id, referenzBelId});
            }
            else
            {
                // The non-recursive case goes the other way and returns the documents whose
                // ReferenzBelID is referenzBelId. Example: if 2 references 1, referenzBelId 1
                // yields 2.
                var sql = string.Format(_belegSql, belegBereich, string.Format(_belegReferenzBelegClause, ""));
                return man.MainDevice.Query<int>(sql, new {manId = man.Id, referenzBelId});
            }
        }

        /// <summary>
        /// Same as the non-recursive lookup, narrowed to one Belegkennzeichen. Here a referenzBelId
        /// of 0 is still queried, not short-circuited.
        /// </summary>
        public static IEnumerable<int> GetBelege(Mandant man, int referenzBelId, Erfassungsart erfassungsart, string belegkennzeichen)
        {
            string belegBereich = erfassungsart == Erfassungsart.Bestellung ? "EK" : "VK";
            var sql = string.Format(_belegSql,
                                    belegBereich, string.Format(_belegReferenzBelegClause, " and b.Belegkennzeichen = @belegkennzeichen"));
            return man.MainDevice.Query<int>(sql, new { manId = man.Id, referenzBelId, belegkennzeichen });
        }

        /// <summary>
        /// Finds documents by year and number, ordered ascending by id. The overload below adds a
        /// Belegkennzeichen condition.
        /// </summary>
        public static IEnumerable<int> GetBelege(Mandant man, short belegjahr, int belegnummer, Erfassungsart erfassungsart)
        {
            string belegBereich = erfassungsart == Erfassungsart.Bestellung ? "EK" : "VK";
            var sql = string.Format(_belegSql,
                                    belegBereich, string.Format(_belegBelegjahrBelegnummerClause, ""));
            return man.MainDevice.Query<int>(sql, new { manId = man.Id, belegjahr, belegnummer });
        }

        public static IEnumerable<int> GetBelege(Mandant man, short belegjahr, int belegnummer, Erfassungsart erfassungsart, string belegkennzeichen)
        {
            string belegBereich = erfassungsart == Erfassungsart.Bestellung ? "EK" : "VK";
            var sql = string.Format(_belegSql,
                                    belegBereich, string.Format(_belegBelegjahrBelegnummerClause, " and b.Belegkennzeichen = @belegkennzeichen"));
            return man.MainDevice.Query<int>(sql, new { manId = man.Id, belegjahr, belegnummer, belegkennzeichen });
        }

        [CanBeNull]
        public static VKBelegeItem GetBelegVerkauf(Mandant man, int belid)
        {
            // A hit costs two dictionary lookups. A cached entry is never refreshed from the
            // database; it changes only when a document of another Mandant with the same BelId
            // overwrites it.
            if (BelegeVerkauf.ContainsKey(belid) && BelegeVerkauf[belid].Mandant == man.Id)
                return BelegeVerkauf[belid];

            var beleg = man.MainDevice.Entities.VKBelege.GetItem(belid, man.Id);
            // A null result is not cached, so a missing document is queried again on every call.
            if (beleg != null)
                BelegeVerkauf[belid] = beleg;
            return beleg;
        }

        [CanBeNull]
        public static EKBelegeItem GetBelegEinkauf(Mandant man, int belid)
        {
            if (BelegeEinkauf.ContainsKey(belid) && BelegeEinkauf[belid].Mandant == man.Id)
                return BelegeEinkauf[belid];

            var beleg = man.MainDevice.Entities.EKBelege.GetItem(man.Id, belid);
            if (beleg != null)
            BelegeEinkauf[belid] = beleg;
            return beleg;
        }

        /// <summary>
        /// Holds the semaphores taken by GetBeleg and is disposed together with the provider.
        /// </summary>
        private readonly AbfSemaManager _semaMgr = new AbfSemaManager();

        /// <summary>
        /// Loads a document as a Beleg engine object, first taking its semaphore unless aquireSema
        /// is false. On success the semaphore stays with _semaMgr and is not released here.
        /// </summary>
        public Beleg GetBeleg(Mandant man, Erfassungsart erfassungsArt, int belId, bool aquireSema = true)
        {
            string semaname = null;
            try
            {
                if (aquireSema)
                    semaname = _semaMgr.AquireSemaphore(man, erfassungsArt, belId);
                Beleg beleg = new Beleg(man, erfassungsArt);
                // A false result from Load becomes OfficeLineException 25020 with the BelId in its
                // message. The catch below rethrows it after handing over the semaphore.
                if (!beleg.Load(belId))
                    throw new OfficeLineException(25020, string.Format(Resources.ErrAbfBelegInitFailed, belId));
                return beleg;
            }
            catch (Exception)
            {
                // Any failure, including the one thrown above, passes the semaphore name to
                // DisposeSemaphore. semaname is still null when no semaphore was requested or
                // acquiring it threw.
                _semaMgr.DisposeSemaphore(semaname);
                // A bare throw keeps the original exception and its stack trace.
                throw;
            }
        }

        public void Dispose()
        {
            _semaMgr.Dispose();
        }

        /// <summary>
        /// Reads the Bearbeiter of one document, and a BelId of 0 returns null without a query.
        /// Unlike GetBelege, only Verkauf selects the VK view here; every other Erfassungsart reads
        /// KHKEKBelege.
        /// </summary>
        public static string GetOLBearbeiter(Mandant man, int belId, Erfassungsart erfassungsart)
        {
            if (belId == 0)
                return null;
            string sqlview = (erfassungsart == Erfassungsart.Verkauf) ? "KHKVKBelege" : "KHKEKBelege";
            const string sql = "select Bearbeiter from {0} with (readuncommitted) where Mandant = @manId and BelId = @belId";
            var resultsql = string.Format(sql, sqlview);
            return man.MainDevice.ExecuteScalar<string>(resultsql, new { manId = man.Id, belId });
        }

        /// <summary>
        /// Same lookup pattern as GetOLBearbeiter, for the Liefertermin column.
        /// </summary>
        public static DateTime? GetOLLiefertermin(Mandant man, int belId, Erfassungsart erfassungsart)
        {
            if (belId == 0)
                return null;
            string sqlview = (erfassungsart == Erfassungsart.Verkauf) ? "KHKVKBelege" : "KHKEKBelege";
            const string sql = "select Liefertermin from {0} with (readuncommitted) where Mandant = @manId and BelId = @belId";
            var resultsql = string.Format(sql, sqlview);
            // The scalar is read as a nullable DateTime, so a missing row or date yields null.
            return man.MainDevice.ExecuteScalar<DateTime?>(resultsql, new { manId = man.Id, belId });
        }

        /// <summary>
        /// Checks for an account numbered empfaenger for the Mandant, with KtoArt "D" for Verkauf
        /// and "K" for every other Erfassungsart.
        /// </summary>
        public static bool IsEmpfaenger(Mandant man, string empfaenger, Erfassungsart erfassungsart)
        {
            const string sql = "select Kto from ELBELORKontokorrent with (readuncommitted) where Mandant = @manId and Kto = @empfaenger and KtoArt = @ktoArt";
            var ktoArt = (erfassungsart == Erfassungsart.Verkauf) ? "D" : "K";
            return man.MainDevice.Exists(sql, new {manId = man.Id, empfaenger, ktoArt});
        }

        public static void ResetKommissionierungKennzeichen(Mandant man, int belId)
        {
            // Always targets the sales table. The isnull condition leaves rows that are already 0
            // or null untouched, so a repeated call changes nothing further.
            const string sql = "update KHKVKBelege set Kommissionierungsfreigabe = 0 where Mandant = @Mandant and BelId = @belId and isnull(Kommissionierungsfreigabe, 0) != 0";
            man.MainDevice.Execute(sql, new {Mandant = man.Id, belId});
        }
    }
}
