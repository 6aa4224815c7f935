/*
 * Reads storage locations (Lagerplaetze) and attaches each one's storage area (Lagerort) through a
 * second lookup by Lagerkennung. LagerplatzData offers key lookups, paged listings and searches
 * against the database. Paging is done in memory: Page 0 is treated as 1, PageSize 0 returns every
 * row, and Skip is PageSize*(Page-1). LagerplaetzeCache and LagerplatzDataCache keep a per-key
 * in-memory list of the locations of active areas and search it without touching the database.
 */
using System;
using System.Data;
using belnetor.Extensions.Data;
using Dapper;
using System.Collections.Generic;
using System.Linq;
using System.Collections.Concurrent;

namespace belnetor.Mde.Next.Data
{
    public static class LagerplatzData
    {
        /// <summary>
        /// Two key lookups: returns null when the location is missing, otherwise it also loads its
        /// area by Lagerkennung and Mandant.
        /// </summary>
        public static LagerplaetzeItem Get(IDbConnection conn, IDbTransaction trans, short manId, int platzId) {
            var lp = conn.SelectByKey<LagerplaetzeItem>(new { PlatzID = platzId, Mandant = manId }, trans);
            if (lp == null) return null;
            lp.Lagerort = conn.SelectByKey<LagerorteItem>(new { Lagerkennung = lp.Lagerkennung, Mandant = manId }, trans);
            return lp;
        }

        /// <summary>
        /// Selects by the given parameters and optional where clause. Returns null, not an empty
        /// sequence, when nothing matches.
        /// </summary>
        public static IEnumerable<LagerplaetzeItem> Get(IDbConnection conn, IDbTransaction trans,  Dictionary<string, object> prms, string clause = null)
        {
            var plaetze = conn.SelectByClause<LagerplaetzeItem>(prms, trans, clause);
            if (!plaetze.Any()) return null;
            var lagerkennungs = plaetze.Select(p => p.Lagerkennung).Distinct();
            // The area query uses the first location's Mandant for all locations. Dapper expands
            // the distinct Lagerkennung list into the IN parameter.
            var orte = conn.SelectByClause<LagerorteItem>(new Dictionary<string, object> { { "lagerkennungs", lagerkennungs }, { "Mandant", plaetze.First().Mandant } }, trans, "Mandant = @Mandant and Lagerkennung in @lagerkennungs");

            foreach (var platz in plaetze)
            {
                // Lagerort stays null for a location whose Lagerkennung has no matching area row.
                platz.Lagerort = orte.FirstOrDefault(l => l.Lagerkennung == platz.Lagerkennung);
            }

            return plaetze;
        }

        public static IEnumerable<LagerplaetzeItem> Get(IDbConnection conn, IDbTransaction trans, short manId, int[] platzIds)
        {
            // Dapper expands platzIds into an IN list. Unlike GetAll, this query does not filter
            // on active areas.
            string sql = "select l.* from ELBELORLagerplaetze as l with (readuncommitted) where l.Mandant = @manId and l.PlatzId in @platzIds";
            if (conn.DBEngine() == DatabaseEngine.Sqlite) sql = sql.Replace("with (readuncommitted)", "");

            var result = conn.Query<LagerplaetzeItem>(sql, new { manId = manId, platzIds = platzIds }, trans);
            // Dapper buffers Query results by default, so InitLagerorte sets Lagerort on the same
            // objects that are returned.
            if (!result.Any()) return null;

            InitLagerorte(conn, trans, manId, result);

            return result;
        }

        /// <summary>
        /// Loads every location of an active area, ordered by Kurzbezeichnung. Example: Page 3 with
        /// PageSize 20 skips 40 rows and takes 20, and TotalItems stays the full count.
        /// </summary>
        public static SearchResult<LagerplaetzeItem> GetAll(IDbConnection conn, IDbTransaction trans, short manId, SearchParameters input)
        {
            var sql = "select l.* from ELBELORLagerplaetze as l with (readuncommitted) " +
                " inner join ELBELORLagerorte as lo with (readuncommitted) on l.Mandant = lo.Mandant and l.Lagerkennung = lo.Lagerkennung" +
                " where l.Mandant = @manId and lo.Aktiv = -1 order by l.Kurzbezeichnung";
            if (conn.DBEngine() == DatabaseEngine.Sqlite) sql = sql.Replace("with (readuncommitted)", "");

            var result = conn.Query<LagerplaetzeItem>(sql, new { manId = manId }, trans).ToList();
            var resultsPaged = new SearchResult<LagerplaetzeItem>() { Page = input.Page == 0 ? 1 : input.Page, PageSize = input.PageSize, TotalItems = result.Count() };
            resultsPaged.Items = input.PageSize == 0 ? result : result.Skip(resultsPaged.PageSize * (resultsPaged.Page-1)).Take(input.PageSize);
            // Areas are loaded only for the items on the returned page.
            InitLagerorte(conn, trans, manId, resultsPaged.Items);
            return resultsPaged;
        }

        /// <summary>
        /// Fills Lagerort for the given locations with a single query over their distinct
        /// Lagerkennungen. An empty input returns early, before any IN list is built.
        /// </summary>
        private static void InitLagerorte(IDbConnection conn, IDbTransaction trans, short manId, IEnumerable<LagerplaetzeItem> lagerplaetze)
        {
            if (!lagerplaetze.Any()) return;
            var lagerKennungs = lagerplaetze.Select(p => p.Lagerkennung).Distinct();
            var sql = "select * from ELBELORLagerorte where Mandant = @manId and Lagerkennung in @lkns";
            var orte = conn.Query<LagerorteItem>(sql, new { manId = manId, lkns = lagerKennungs }, trans);

            foreach (var platz in lagerplaetze)
            {
                platz.Lagerort = orte.FirstOrDefault(l => l.Lagerkennung == platz.Lagerkennung);
            }
        }

        public static SearchResult<LagerplaetzeItem> Search(IDbConnection conn, IDbTransaction trans, short manId, SearchParameters input)
        {
            int platzId;
            // When parsing fails, platzId is 0, and the value is still passed as a parameter
            // below.
            var isIntSearch = int.TryParse(input.Search, out platzId);

            var sql = "select * from ELBELORLagerplaetze where Mandant = @manId";
            // An empty search falls back to GetAll, which is limited to active areas; the search
            // queries below do not join areas at all.
            if (string.IsNullOrWhiteSpace(input.Search)) return GetAll(conn, trans, manId, input);
            if (isIntSearch)
            {
                // A numeric search matches the exact PlatzID or any Kurzbezeichnung containing the
                // digits. A text search compares lower-cased values, so it ignores case.
                sql += " and (PlatzID = @platzId or Kurzbezeichnung like @input)";
            }
            else
            {
                sql += " and lower(Kurzbezeichnung) like lower(@input)";

            }
            var result = conn.Query<LagerplaetzeItem>(sql, new { manId = manId, input = $"%{input.Search}%", platzId = platzId }, trans);

            // An empty match returns Page and PageSize at their defaults, not the requested
            // values.
            if (!result.Any()) return new SearchResult<LagerplaetzeItem>() { TotalItems = 0 };

            var resultsPaged = new SearchResult<LagerplaetzeItem>() { Page = input.Page == 0 ? 1 : input.Page, PageSize = input.PageSize, TotalItems = result.Count() };

            // An exact PlatzID hit narrows the result to that location. Example: searching "12"
            // that finds PlatzID 12 and the names "A12" and "B120" keeps only PlatzID 12.
            if (result.Any(a => a.PlatzID == platzId)) result = result.Where(a => a.PlatzID == platzId);
            resultsPaged.TotalItems = result.Count();
            resultsPaged.Items = input.PageSize == 0 ? result : result.Skip(resultsPaged.PageSize * (resultsPaged.Page-1)).Take(input.PageSize);            

            // Areas are filled for the whole matching set, not only the returned page.
            InitLagerorte(conn, trans, manId, result);

            return resultsPaged;
        }

        /// <summary>
        /// Searches only the locations registered for the count list in abaMdeIVLagerplaetze. There
        /// is no active-area filter and no narrowing to an exact PlatzID hit.
        /// </summary>
        public static SearchResult<LagerplaetzeItem> SearchInventur(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId, SearchParameters input)
        {
            var sql = "select ELBELORLagerplaetze.* from ELBELORLagerplaetze " +
                " inner join abaMdeIVLagerplaetze mlp " +
                " on ELBELORLagerplaetze.Mandant = mlp.Mandant and ELBELORLagerplaetze.PlatzId = mlp.PlatzId " +
                " where ELBELORLagerplaetze.Mandant = @manId and mlp.ZaehllisteId = @zaehllisteId";

            IEnumerable<LagerplaetzeItem> result;

            if (!string.IsNullOrWhiteSpace(input.Search))
            {
                
                var isIntSearch = int.TryParse(input.Search, out var platzId);

                if (isIntSearch)
                {
                    sql += " and (ELBELORLagerplaetze.PlatzID = @platzId or ELBELORLagerplaetze.Kurzbezeichnung like @input)";

                    result = conn.Query<LagerplaetzeItem>(sql, new { manId = manId, input = $"%{input.Search}%", zaehllisteId = zaehllisteId, platzId = platzId }, trans);
                }
                else
                {
                    // Text search uses plain LIKE, so case sensitivity follows the database
                    // collation.
                    sql += " and ELBELORLagerplaetze.Kurzbezeichnung like @input";

                    result = conn.Query<LagerplaetzeItem>(sql, new { manId = manId, input = $"%{input.Search}%", zaehllisteId = zaehllisteId }, trans);
                }
            }
            else
                result = conn.Query<LagerplaetzeItem>(sql, new { manId = manId, input = $"%{input.Search}%", zaehllisteId = zaehllisteId }, trans);

            if (!result.Any()) return new SearchResult<LagerplaetzeItem>() { TotalItems = 0 };

            var resultsPaged = new SearchResult<LagerplaetzeItem>() { Page = input.Page == 0 ? 1 : input.Page, PageSize = input.PageSize, TotalItems = result.Count() };

            resultsPaged.Items = input.PageSize == 0 ? result : result.Skip(resultsPaged.PageSize * (resultsPaged.Page - 1)).Take(input.PageSize);

            InitLagerorte(conn, trans, manId, result);

            return resultsPaged;
        }

        /// <summary>
        /// Sums the stock of one article variant at one location. Dapper converts a NULL SUM to 0
        /// for decimal, so no matching rows returns 0 and the nullable result is never null.
        /// </summary>
        public static decimal? GetLagerBestand(IDbConnection conn, IDbTransaction trans, short manId, int platzId, string artikelnummer, int auspraegungId)
        {

            var sql = "select Sum(Bestand) Bestand from ELBELORLagerplatzbestaende with (readuncommitted) " +
                " where Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and PlatzID = @platzId";
            if (conn.DBEngine() == DatabaseEngine.Sqlite) sql = sql.Replace("with (readuncommitted)", "");
            return conn.ExecuteScalar<decimal>(sql, new
            {
                manId = manId,
                artikelnummer = artikelnummer,
                auspraegungId = auspraegungId,
                platzId = platzId
            }, trans);
        }
    }

    /// <summary>
    /// One cache per connection name and Mandant; if two callers race, the first added entry stays and the
    /// other instance is returned only to its caller.
    /// </summary>
    public static class LagerplaetzeCache {
        /// <summary>
        /// Keyed by connection name and Mandant, for example "Main|1". Entries are never removed
        /// here, so a cached list keeps its first-loaded contents.
        /// </summary>
        static readonly ConcurrentDictionary<string, LagerplatzDataCache> _cache = new ConcurrentDictionary<string, LagerplatzDataCache>();

        public static LagerplatzDataCache Get(string dataConnName, IDbConnection conn, IDbTransaction trans, short manId) {
            var key = dataConnName + "|" + manId;
            if (_cache.TryGetValue(key, out LagerplatzDataCache lpCache)) return lpCache;
            // A miss loads the full location list with no lock held.
            var lpdc = LagerplatzDataCache.Load(conn, trans, manId);
            _cache.TryAdd(key, lpdc);
            return lpdc;
        }
    }

    /// <summary>
    /// An in-memory snapshot of one Mandant's locations of active areas, with search and paging
    /// that run without the database.
    /// </summary>
    public class LagerplatzDataCache {
        /// <summary>
        /// The constructor is private; instances come only from Instance and Load.
        /// </summary>
        private LagerplatzDataCache(List<LagerplaetzeItem> lps) {
            Lagerplaetze = lps;
        }

        /// <summary>
        /// This registry is separate from LagerplaetzeCache and keyed by connection string, so the
        /// two caches hold different instances.
        /// </summary>
        static readonly ConcurrentDictionary<string, LagerplatzDataCache> _instances = new ConcurrentDictionary<string, LagerplatzDataCache>();
        /// <summary>
        /// One lock covers all keys, so a first load for one key blocks first loads for every other
        /// key.
        /// </summary>
        static object _locker = new object();
        public List<LagerplaetzeItem> Lagerplaetze { get; private set; }

        /// <summary>
        /// Double-checked lock so the location list is loaded once per connection string and manId.
        /// </summary>
        public static LagerplatzDataCache Instance(IDbConnection conn, IDbTransaction trans, short manId) {
            var key = conn.ConnectionString + "|" + manId;
            if (!_instances.TryGetValue(key, out LagerplatzDataCache instance)) {
                lock (_locker) {
                    if (!_instances.TryGetValue(key, out instance)) {
                        // If GetLagerplaetze throws, nothing is stored and the next call tries
                        // again.
                        instance = _instances[key] = new LagerplatzDataCache(GetLagerplaetze(conn, trans, manId));
                    }
                }
            }
            return instance;
        }

        /// <summary>
        /// Builds a fresh instance every time without registering it. LagerplaetzeCache uses it to
        /// decide storage itself.
        /// </summary>
        internal static LagerplatzDataCache Load(IDbConnection conn, IDbTransaction trans, short manId) {
            return new LagerplatzDataCache(GetLagerplaetze(conn, trans, manId));
        }

        /// <summary>
        /// Locations are restricted to active areas, but the area query reads every area of the
        /// Mandant; both lists are matched by Lagerkennung.
        /// </summary>
        static List<LagerplaetzeItem> GetLagerplaetze(IDbConnection conn, IDbTransaction trans, short manId) {
            var sql = "select l.* from ELBELORLagerplaetze as l with (readuncommitted) " +
                " inner join ELBELORLagerorte as lo with (readuncommitted) on l.Mandant = lo.Mandant and l.Lagerkennung = lo.Lagerkennung" +
                " where l.Mandant = @manId and lo.Aktiv = -1 order by l.Kurzbezeichnung";
            if (conn.DBEngine() == DatabaseEngine.Sqlite) sql = sql.Replace("with (readuncommitted)", "");
            var result = conn.Query<LagerplaetzeItem>(sql, new { manId = manId }, trans).ToList();

            sql = "select * from ELBELORLagerorte where Mandant = @manId ";
            var orte = conn.Query<LagerorteItem>(sql, new { manId = manId }, trans);

            foreach (var platz in result) {
                platz.Lagerort = orte.FirstOrDefault(l => l.Lagerkennung == platz.Lagerkennung);
            }
            return result;
        }

        /// <summary>
        /// Searches the snapshot. A positive number first tries an exact PlatzID match. When that
        /// finds nothing, it falls back to Kurzbezeichnung containing the text, using
        /// case-sensitive ordinal comparison. Example: "7" with no PlatzID 7 returns the names
        /// containing "7"; "0" or "-3" go straight to the name search.
        /// </summary>
        public SearchResult<LagerplaetzeItem> Search(SearchParameters input) {
            IEnumerable<LagerplaetzeItem> result = new List<LagerplaetzeItem>();

            var isIntSearch = int.TryParse(input.Search, out var platzId);
            if (isIntSearch && platzId > 0) {
                result = Lagerplaetze.Where(a => a.PlatzID == platzId);
            }
            if (!result.Any()) {
                // Empty or whitespace text returns the whole snapshot.
                result = string.IsNullOrWhiteSpace(input.Search) ? Lagerplaetze : Lagerplaetze.Where(a => a.Kurzbezeichnung.Contains(input.Search));
            }

            var resultsPaged = new SearchResult<LagerplaetzeItem>() { Page = input.Page == 0 ? 1 : input.Page, PageSize = input.PageSize, TotalItems = result.Count() };

            resultsPaged.Items = input.PageSize == 0 ? result : result.Skip(resultsPaged.PageSize * (resultsPaged.Page - 1)).Take(input.PageSize);

            return resultsPaged;
        }
    }
}
