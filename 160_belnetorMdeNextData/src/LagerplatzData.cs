/*
 * Reads storage places from ELBELORLagerplaetze and attaches each one's storage location through
 * InitLagerorte, which loads all needed locations in one query. The methods look places up by one
 * ID or a set of IDs, list the places in active locations, search by text or number, or search
 * within a count list. The list and search methods share the same in-memory paging into
 * SearchResult. On SQLite the readuncommitted table hints are removed from the SQL before it runs.
 */
using belnetor.Data;
using Dapper;
using System.Data;

namespace belnetor.MdeNext.Data
{
    public static class LagerplatzData
    {
        public static LagerplaetzeItem Get(IDbConnection conn, IDbTransaction trans, short manId, int platzId)
        {
            var sql = @"select * from ELBELORLagerplaetze with (readuncommitted) 
                        where  Mandant = @manId and PlatzID = @platzId";

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                sql = sql.Replace("with (readuncommitted)", "");
            }

            var lp = conn.QueryWithUserFieldsFirstOrDefault<LagerplaetzeItem>(sql, new { platzId, manId }, trans);

            if (lp == null)
            {
                return null;
            }

            // The single place is wrapped in an array so it goes through the same location lookup
            // as a list.
            InitLagerorte(conn, trans, manId, new[] { lp });

            return lp;
        }

        public static IEnumerable<LagerplaetzeItem> Get(IDbConnection conn, IDbTransaction trans, short manId, int[] platzIds)
        {
            // Dapper expands @platzIds into a parameter list for the in clause; IDs without a row
            // are simply missing from the result.
            var sql = @"select l.* from ELBELORLagerplaetze as l with (readuncommitted) where l.Mandant = @manId and l.PlatzId in @platzIds";

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                sql = sql.Replace("with (readuncommitted)", "");
            }

            var lps = conn.Query<LagerplaetzeItem>(sql, new { platzIds, manId }, trans, buffered: true);

            if(!lps.Any())
            {
                return Enumerable.Empty<LagerplaetzeItem>();
            }

            InitLagerorte(conn, trans, manId, lps);

            return lps;
        }

        /// <summary>
        /// Fetches the locations for all distinct Lagerkennung values of the given places in one
        /// query, then sets each place's Lagerort in memory. A place whose Lagerkennung has no row
        /// gets null. The places are changed in place, so the caller's objects carry the result.
        /// </summary>
        static void InitLagerorte(IDbConnection conn, IDbTransaction trans, short manId, IEnumerable<LagerplaetzeItem> lagerplaetze)
        {
            if (!lagerplaetze.Any())
            {
                return;
            }

            var lkns = lagerplaetze.Select(p => p.Lagerkennung).Distinct();

            var lorteSql = @"select * from ELBELORLagerorte with (readuncommitted) where Mandant = @manId and Lagerkennung in @lkns";

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                lorteSql = lorteSql.Replace("with (readuncommitted)", "");
            }

            var orte = conn.Query<LagerorteItem>(lorteSql, new { manId, lkns }, trans, buffered: true);

            foreach (var platz in lagerplaetze)
            {
                platz.Lagerort = orte.FirstOrDefault(l => l.Lagerkennung == platz.Lagerkennung);
            }
        }

        public static SearchResult<LagerplaetzeItem> GetAll(IDbConnection conn, IDbTransaction trans, short manId, SearchParameters input)
        {
            var sql = @"select l.* from ELBELORLagerplaetze as l with (readuncommitted) 
                        inner join ELBELORLagerorte as lo with (readuncommitted)
                        on l.Mandant = lo.Mandant and l.Lagerkennung = lo.Lagerkennung
                        where l.Mandant = @manId and lo.Aktiv = -1 order by l.Kurzbezeichnung";

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                sql = sql.Replace("with (readuncommitted)", "");
            }


            // Only places whose location is active are read, ordered by Kurzbezeichnung; all rows
            // are loaded and paging happens in memory.
            var data = conn.Query<LagerplaetzeItem>(sql, new { manId }, trans, buffered: true);

            // Example: PageSize 20 with Page 3 skips 40 rows and takes 20, and PageSize 0 returns
            // every row. Page 0 is reported as 1, and its skip count of -20 is treated by LINQ as
            // zero, so it yields the first page.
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

            // Only the rows of the current page get their location. Items is a lazy Skip/Take over
            // the buffered rows, so the caller gets the same objects back, with the Lagerort set
            // here.
            InitLagerorte(conn, trans, manId, result.Items);

            return result;
        }

        public static SearchResult<LagerplaetzeItem> Search(IDbConnection conn, IDbTransaction trans, short manId, SearchParameters input)
        {
            var sql = @"select * from ELBELORLagerplaetze where Mandant = @manId";

            // An empty search falls back to GetAll, which lists only places in active locations.
            // The searches below do not join the locations, so they also find places in inactive
            // ones.
            if (string.IsNullOrWhiteSpace(input.Search))
            {
                return GetAll(conn, trans, manId, input);
            }

            if (int.TryParse(input.Search, out var platzId))
            {
                // A numeric search matches either the place ID or any name containing the digits;
                // for example "12" finds ID 12 and also names such as A12 or B120.
                sql += " and (PlatzID = @platzId or Kurzbezeichnung like @input)";
            }
            else
            {
                sql += " and Kurzbezeichnung like @input";
            }

            var data = conn.Query<LagerplaetzeItem>(sql, new { manId, input = "%" + input.Search + "%", platzId }, trans, buffered: true);

            if (!data.Any())
            {
                // With no hits the result carries only TotalItems 0; Page, PageSize and Items keep
                // their defaults.
                return new SearchResult<LagerplaetzeItem>
                {
                    TotalItems = 0,
                };
            }

            var result = new SearchResult<LagerplaetzeItem>
            {
                Page = input.Page == 0 ? 1 : input.Page,
                PageSize = input.PageSize,
                TotalItems = data.Count(),
            };

            // For a numeric search, an exact ID hit wins: in the example above only the place with
            // ID 12 is kept, and TotalItems is counted again.
            if (data.Any(a => a.PlatzID == platzId))
            {
                data = data.Where(a => a.PlatzID == platzId);
                result.TotalItems = data.Count();
            }

            // Paging uses result.Page, so a requested Page 0 skips nothing.
            result.Items = input.PageSize == 0
                    ? data
                    : data.Skip(result.PageSize * (result.Page - 1))
                            .Take(input.PageSize);

            // Unlike GetAll, this attaches locations to every hit, not only to the rows of the
            // page.
            InitLagerorte(conn, trans, manId, data);

            return result;
        }

        /// <summary>
        /// Searches only places assigned to the count list in abaMdeIVLagerplaetze. A numeric
        /// search must equal the place ID exactly, other text must occur in Kurzbezeichnung, and an
        /// empty search returns all of the list's places.
        /// </summary>
        public static SearchResult<LagerplaetzeItem> SearchInventur(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId, SearchParameters input)
        {
            var sql = @"select ELBELORLagerplaetze.* from ELBELORLagerplaetze
                        inner join abaMdeIVLagerplaetze mlp 
                        on ELBELORLagerplaetze.Mandant = mlp.Mandant and ELBELORLagerplaetze.PlatzId = mlp.PlatzId 
                        where ELBELORLagerplaetze.Mandant = @manId and mlp.ZaehllisteId = @zaehllisteId";

            IEnumerable<LagerplaetzeItem> data;

            if (!string.IsNullOrWhiteSpace(input.Search))
            {
                var isnum = int.TryParse(input.Search, out var platzId);
                if (isnum)
                {
                    sql += " and ELBELORLagerplaetze.PlatzID = @platzId";
                    data = conn.Query<LagerplaetzeItem>(sql, new { manId, platzId, zaehllisteId }, trans, buffered: true);
                }
                else
                {
                    // The pattern is built in code, so it works on SQL Server and SQLite alike.
                    sql += " and ELBELORLagerplaetze.Kurzbezeichnung like @input";
                    data = conn.Query<LagerplaetzeItem>(sql, new { manId, input = "%" + input.Search + "%", zaehllisteId }, trans, buffered: true);
                }
            }
            else
            {
                data = conn.Query<LagerplaetzeItem>(sql, new { manId, input = input.Search, zaehllisteId }, trans, buffered: true);
            }

            if (!data.Any())
            {
                return new SearchResult<LagerplaetzeItem>
                {
                    TotalItems = 0,
                };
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

            InitLagerorte(conn, trans, manId, data);

            return result;
        }

        /// <summary>
        /// Adds up Bestand over all rows for this place, article and variant.
        /// </summary>
        public static decimal? GetLagerBestand(IDbConnection conn, IDbTransaction trans, short manId, int platzId, string artikelnummer, int auspraegungId)
        {
            var sql = @"select Sum(Bestand) Bestand from ELBELORLagerplatzbestaende with (readuncommitted) 
                           where Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and PlatzID = @platzId";

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                sql = sql.Replace("with (readuncommitted)", "");
            }

            return conn.ExecuteScalar<decimal>(sql, new { manId, platzId, artikelnummer, auspraegungId }, trans);
        }
    }
}
