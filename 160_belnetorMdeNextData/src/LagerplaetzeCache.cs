using belnetor.Data;
using Dapper;
using System.Collections.Concurrent;
using System.Data;

namespace belnetor.MdeNext.Data
{
    public static class LagerplaetzeCache
    {
        /// <summary>
        /// Keyed by connection name and manId.
        /// </summary>
        static readonly ConcurrentDictionary<string, LagerplatzDataCache> _cache = new ConcurrentDictionary<string, LagerplatzDataCache>();

        /// <summary>
        /// Returns an alphabetically soreted collection of Lagerplaetze for the current Mandant 
        /// </summary>
        /// <param name="dataConnName"></param>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <returns></returns>
        public static LagerplatzDataCache Get(string dataConnName, IDbConnection conn, IDbTransaction trans, short manId)
        {
            // A cached entry is returned without reloading, so storage places changed later are
            // not seen here.
            var key = dataConnName + "|" + manId;
            if(_cache.TryGetValue(key, out var cache))
            {
                return cache;
            }

            var newCache = LagerplatzDataCache.Load(conn, trans, manId);

            // If another thread adds first, TryAdd fails and this caller still returns its own
            // object.
            _cache.TryAdd(key, newCache);

            return newCache;
        }
    }

    /// <summary>
    /// This class should be instanced once per connection and Mandant
    /// </summary>
    public class LagerplatzDataCache
    {
        static readonly object _locker = new object();
        /// <summary>
        /// Keyed by connection string and manId.
        /// </summary>
        static readonly ConcurrentDictionary<string, LagerplatzDataCache> _instances = new ConcurrentDictionary<string, LagerplatzDataCache>();

        public List<LagerplaetzeItem> Lagerplaetze { get; private set; }

        LagerplatzDataCache(List<LagerplaetzeItem> lps)
        {
            Lagerplaetze = lps;
        }

        /// <summary>
        /// Returns an alphabetically sorted collection of all available storage places
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <returns></returns>
        public static LagerplatzDataCache Instance(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var key = conn.ConnectionString + "|" + manId;
            if (!_instances.TryGetValue(key, out var instance))
            {
                // Double-checked lock, so the places are read from the database only once per key
                // even when calls run in parallel.
                lock (_locker)
                {
                    if (!_instances.TryGetValue(key, out instance))
                    {
                        instance = _instances[key] = new LagerplatzDataCache(GetLagerplaetze(conn, trans, manId));
                    }
                }
            }

            return instance;
        }

        internal static LagerplatzDataCache Load(IDbConnection conn, IDbTransaction trans, short manId)
        {
            return new LagerplatzDataCache(GetLagerplaetze(conn, trans, manId));
        }

        static List<LagerplaetzeItem> GetLagerplaetze(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var lpSql = @"select l.* from ELBELORLagerplaetze as l with (readuncommitted) 
                        inner join ELBELORLagerorte as lo with (readuncommitted)
                        on l.Mandant = lo.Mandant and l.Lagerkennung = lo.Lagerkennung
                        where l.Mandant = @manId and lo.Aktiv = -1 order by l.Kurzbezeichnung";

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                lpSql = lpSql.Replace("with (readuncommitted)", "");
            }

            var lps = conn.Query<LagerplaetzeItem>(lpSql, new { manId }, trans, buffered: true).ToList();

            var loSql = @"select * from ELBELORLagerorte where Mandant = @manId ";

            var orte = conn.Query<LagerorteItem>(loSql, new { manId }, trans, buffered: true);

            foreach (var platz in lps)
            {
                // Places whose Lagerkennung has no matching storage location keep a null Lagerort.
                platz.Lagerort = orte.FirstOrDefault(l => l.Lagerkennung == platz.Lagerkennung);
            }

            return lps;
        }

        /// <summary>
        /// Returns the lagerplatz with id platzId, or null if not exist
        /// </summary>
        /// <param name="platzId"></param>
        /// <returns></returns>
        public LagerplaetzeItem Get(int platzId)
        {
            return Lagerplaetze.FirstOrDefault(a => a.PlatzID == platzId);
        }

        /// <summary>
        /// Searches the current available Lagerplaetze for SearchParameters.Search
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        public SearchResult<LagerplaetzeItem> Search(SearchParameters input)
        {
            var isnum = int.TryParse(input.Search, out var platzId);

            IEnumerable<LagerplaetzeItem> data = new List<LagerplaetzeItem>();

            // A positive number is first tried as a PlatzID; if no place has that ID, the text
            // search below runs instead.
            if (isnum && platzId > 0)
            {
                data = Lagerplaetze.Where(a => a.PlatzID == platzId);
            }

            if (!data.Any())
            {
                // An empty search returns all places; otherwise the match is case-insensitive and
                // ignores places with no Kurzbezeichnung.
                data = string.IsNullOrWhiteSpace(input.Search) ? Lagerplaetze : Lagerplaetze.Where(a => !string.IsNullOrWhiteSpace(a.Kurzbezeichnung) && a.Kurzbezeichnung.ToLower().Contains(input.Search.ToLower()));
            }

            var result = new SearchResult<LagerplaetzeItem>
            {
                Page = input.Page == 0 ? 1 : input.Page,
                PageSize = input.PageSize,
                TotalItems = data.Count(),
                Items = input.PageSize == 0
                    ? data
                    : data.Skip(input.PageSize * (input.Page - 1))
                            .Take(input.PageSize),
            };

            return result;
        }
    }
}
