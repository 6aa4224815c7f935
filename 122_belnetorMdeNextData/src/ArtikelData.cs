/*
 * Reads articles from ELBELORArtikel for one Mandant value, together with their variants, variant
 * display texts and, where present, EAN rows, and also updates a memo field. Search builds a LIKE
 * query over the article number, matchcode and EAN columns, counts the distinct hits and pages
 * them. It then loads the full article rows and attaches the variant and EAN lists in memory; a
 * blank search is handed to GetAll instead. Optional joins and columns depend on the DatabaseState
 * flags HasEttiketierung and HasRvb. Every query that carries the SQL Server hint "with
 * (readuncommitted)" has it removed when the connection reports SQLite.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using belnetor.Extensions.Data;
using belnetor.MdeNext.Data;

namespace belnetor.Mde.Next.Data
{
    public static class ArtikelData
    {
        public static SearchResult<ArtikelItem> Search(System.Data.IDbConnection conn,
                                                                           System.Data.IDbTransaction trans,
                                                                           short manId,
                                                                           SearchParameters input)
        {
            // DatabaseState is initialised from this connection before its HasEttiketierung and
            // HasRvb flags are read to shape the SQL below.
            DatabaseState.Init(conn);

            // A null, empty or whitespace search returns the plain paged list from GetAll, whose
            // default page size is 200 rather than the 100 used further down.
            if (string.IsNullOrWhiteSpace(input.Search))
            {
                return GetAll(conn, trans, manId, input);
            }

            // The base query yields one row per matching article and variant, so one article
            // number can appear several times; that is why the count below uses distinct.
            var sql = new StringBuilder();
            sql.Append(" select a.Artikelnummer, av.AuspraegungId from ELBELORArtikelVarianten av with (readuncommitted)");
            sql.Append(" inner join ELBELORVariantenAnzeigeTexte vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID");
            sql.Append(" inner join ELBELORArtikel a with (readuncommitted) on av.Mandant = a.Mandant and av.Artikelnummer = a.Artikelnummer");

            if (DatabaseState.HasEttiketierung)
            {
                // A left join keeps articles without an abaArtikelEAN row matchable by their other
                // columns, but an article can gain one extra row per EAN entry.
                sql.Append(" left join abaArtikelEAN ae with (readuncommitted) on av.Mandant = ae.Mandant and av.Artikelnummer = ae.Artikel and av.AuspraegungID = ae.AuspraegungID");
            }

            sql.Append(" where a.Mandant = @manId ");

            // Blank searches have already returned above, so this block always adds the search
            // predicate here.
            if (!string.IsNullOrWhiteSpace(input.Search))
            {
                // Article number and matchcode are compared with inputArtikel, which may have one
                // leading zero removed; all EAN columns are compared with the unmodified search
                // text in input.
                sql.Append(" and (a.Artikelnummer like @inputArtikel or a.Matchcode like @inputArtikel or av.EANNummer like @input ");

                if (DatabaseState.HasRvb) sql.Append(" or a.USER_EANHandelseinheit like @input or a.USER_EANPalette like @input or a.USER_EANUnterVP like @input");
                if (DatabaseState.HasEttiketierung) sql.Append(" or ae.EANNummer like @input");
                sql.Append(")");
            }

            // Zero means not set, so page 1 and 100 rows are used; the adjusted values are written
            // back into input and echoed in the result.
            if (input.Page == 0) input.Page = 1;
            if (input.PageSize == 0) input.PageSize = 100;

            // SQLite has no table hints, so the hint text is removed once here, before the same
            // builder is reused for the count and the page query.
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql.Replace("with (readuncommitted)", "");

            // The count wraps the filter query before ORDER BY and paging are appended, so
            // TotalItems covers all matches and not only the current page.
            string countSql = string.Format("select count(distinct artikelnummer) from ({0}) v;", sql);
            var search = input.Search;

            // Example: the search "0123" gives inputArtikel "%123%" while input stays "%0123%"; a
            // single "0" is kept because of the length check.
            if (!string.IsNullOrWhiteSpace(search) && search.Length > 1 && search.StartsWith("0"))
                search = search.Substring(1);

            int count = conn.ExecuteScalar<int>(countSql,
                                                new
                                                {
                                                    manId,
                                                    input = "%" + input.Search + "%",
                                                    inputArtikel = "%" + search + "%"
                                                }
                                                );

            // Paging example: Page 3 with PageSize 100 skips (3 - 1) * 100 = 200 rows and returns
            // rows 201 to 300 ordered by article number; SQLite needs LIMIT/OFFSET, SQL Server
            // needs OFFSET/FETCH.
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
            {
                sql.Append(" order by a.Artikelnummer LIMIT @pageSize OFFSET (@page - 1) * @pageSize;");
            }
            else
            {
                sql.Append(" order by a.Artikelnummer OFFSET (@page - 1) * @pageSize ROWS FETCH NEXT @pageSize ROWS ONLY;");
            }



            var result = conn.Query<ArtikelSearchItem>(sql.ToString(),
                                                       new
                                                       {
                                                           manId,
                                                           input = "%" + input.Search + "%",
                                                           inputArtikel = "%" + search + "%",
                                                           page = input.Page,
                                                           pageSize = input.PageSize
                                                       }).ToList();


            var searchResult = new SearchResult<ArtikelItem>
            {
                Page = input.Page,
                PageSize = input.PageSize,
                TotalItems = count
            };

            // Items is left unassigned in this case, while TotalItems still holds the count.
            if (!result.Any()) return searchResult;  //Keine Artikel gefunden

            //wenn die Artikelnummer exakt gefunden wird, immer diesen Artikel anzeigen. Die Liste enthält alle Artikel, die diesen Artikel enthalten
            if (result.Any(a => a.Artikelnummer == input.Search))
            {
                // The exact match is only checked among the rows of the current page; when it
                // applies, TotalItems still reports the full LIKE count.
                result = result.Where(a => a.Artikelnummer == input.Search).ToList();
            }

            // The distinct article numbers and variant ids of the remaining rows feed the IN lists
            // of the variant and EAN queries.
            var arts = result.Select(a => a.Artikelnummer).Distinct().ToArray();
            var vars = result.Select(a => a.AuspraegungId).Distinct().ToArray();

            var query = "select * from ELBELORArtikel as a with (readuncommitted) where Mandant = @manId and Artikelnummer in @arts";
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                query = query.Replace("with (readuncommitted)", "");

            // Loads the full article rows, including user fields, for the article numbers of the
            // remaining hit rows.
            var items = conn.QueryWithUserFields<ArtikelItem>(query, null,
                                                                            new
                                                                            {
                                                                                manId,
                                                                                arts = result.Select(a => a.Artikelnummer).ToArray()
                                                                            }).ToList();


            // Article numbers and variant ids are filtered as two separate IN lists, so a variant
            // of a listed article is loaded whenever its id appears for any hit on this page.
            query = " select av.*, vt.AuspraegungText from ELBELORArtikelVarianten as av with (readuncommitted) "
                    + " inner join ELBELORVariantenAnzeigeTexte as vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID "
                    + " where av.Mandant = @manId and av.Artikelnummer in @arts and av.AuspraegungID in @varIds";
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                query = query.Replace("with (readuncommitted)", "");

            var vvs = conn.Query<ArtikelVariantenItem>(query,
                                                                       new
                                                                       {
                                                                           manId,
                                                                           arts,
                                                                           varIds = vars
                                                                       });

            // Each article receives the loaded variants with its own number; an article with no
            // loaded variant gets an empty list, which the EAN filter below relies on.
            foreach (var art in items)
            {
                art.Varianten = vvs.Where(v => v.Artikelnummer == art.Artikelnummer).ToList();
            }

            // EAN rows are read only when the labelling tables exist, using the same two
            // independent IN lists as the variant query.
            if (DatabaseState.HasEttiketierung)
            {
                query = "select * from abaArtikelEAN as ae with (readuncommitted) WHERE ae.Mandant = @manId and ae.Artikel in @arts and ae.AuspraegungID in @varIds";
                if (conn.DBEngine() == DatabaseEngine.Sqlite)
                    query = query.Replace("with (readuncommitted)", "");

                var ans = conn.Query<ArtikelEANItem>(query,
                                                                     new
                                                                     {
                                                                         manId,
                                                                         arts,
                                                                         varIds = vars
                                                                     });

                foreach (var art in items)
                {
                    art.ArtikelEans = ans.Where(e => e.Artikel == art.Artikelnummer).ToList();
                }
            }

            // Example: if the search text is exactly the EANNummer of one loaded variant, only the
            // articles owning such a variant are returned; if no variant matches exactly, all
            // loaded articles stay.
            if (!string.IsNullOrWhiteSpace(input.Search) && items.Any(a => a.Varianten.Exists(e => e.EANNummer == input.Search)))
            {
                items = items.Where(a => a.Varianten.Exists(e => e.EANNummer == input.Search)).ToList();
            }

            searchResult.Items = items;
            return searchResult; ;
        }


        public static IEnumerable<ArtikelItem> Get(System.Data.IDbConnection conn, System.Data.IDbTransaction trans,
                                                   Dictionary<string, object> prms,
                                                   string clause = null)
        {
            DatabaseState.Init(conn);

            var arts = conn.SelectByClause<ArtikelItem>(prms, trans, clause);

            var arts2 = arts.Select(a => a.Artikelnummer);
            // The selected article numbers become the IN list bound as @artiklen in the variant
            // query.
            prms.Add("artiklen", arts2);

            var sql = " select av.*, vt.AuspraegungText from ELBELORArtikelVarianten as av with (readuncommitted) "
                    + " inner join ELBELORVariantenAnzeigeTexte as vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID "
                    + " where av.Mandant = @Mandant and av.Artikelnummer in @artiklen";
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("with (readuncommitted)", "");

            // Every entry of prms, including the caller's clause parameters, is copied into
            // DynamicParameters so that the variant query can bind Mandant and artiklen by name.
            var dPrms = new DynamicParameters();

            foreach (var item in prms)
            {
                dPrms.Add(item.Key, item.Value);
            }

            var vvs = conn.QueryWithUserFields<ArtikelVariantenItem>(sql, null, dPrms, trans);

            // Variants are matched to articles in memory by article number; an article without
            // variants gets an empty list.
            foreach (var art in arts)
            {
                art.Varianten = vvs.Where(v => v.Artikelnummer == art.Artikelnummer).ToList();
            }

            return arts;
        }

        /// <summary>
        /// Builds the Mandant and artikeln parameters and a matching clause; for example, Get(conn,
        /// trans, 1, "A1", "B2") selects those two article numbers for Mandant 1.
        /// </summary>
        public static IEnumerable<ArtikelItem> Get(System.Data.IDbConnection conn, System.Data.IDbTransaction trans,
                                                 short manId, params string[] artikeln)
        {
            var prms = new Dictionary<string, object>
            {
                { "Mandant",manId },
                { "artikeln",artikeln }
            };

            return Get(conn, trans, prms, $"Mandant = @Mandant and Artikelnummer in @artikeln");
        }


        /// <summary>
        /// Counts all articles of the Mandant, reads one page ordered by article number, then
        /// attaches variants and, when HasEttiketierung is set, EAN rows for the articles on that
        /// page.
        /// </summary>
        public static SearchResult<ArtikelItem> GetAll(System.Data.IDbConnection conn, System.Data.IDbTransaction trans,
                                                                 short manId, SearchParameters input)
        {
            DatabaseState.Init(conn);

            // The count has no filter, so TotalItems is the number of all articles of this
            // Mandant.
            var sql = "select count(artikelnummer) from ELBELORArtikel a with (readuncommitted) where Mandant = @manId ";

            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("with (readuncommitted)", "");

            int count = conn.ExecuteScalar<int>(sql,
                                                new
                                                {
                                                    manId
                                                }, trans);



            sql = "select * from ELBELORArtikel a with (readuncommitted) where Mandant = @manId";

            if (conn.DBEngine() == DatabaseEngine.Sqlite)
            {
                sql += " order by a.Artikelnummer LIMIT @pageSize OFFSET (@page - 1) * @pageSize;";
            }
            else
            {
                sql += " order by a.Artikelnummer OFFSET (@page - 1) * @pageSize ROWS FETCH NEXT @pageSize ROWS ONLY;";
            }


            // Defaults of page 1 and 200 rows are applied after the SQL text is built but before
            // it runs; this works because page and pageSize are bound as parameters.
            if (input.Page == 0) input.Page = 1;
            if (input.PageSize == 0) input.PageSize = 200;
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("with (readuncommitted)", "");

            var items = conn.QueryWithUserFields<ArtikelItem>(sql, null,
                                                               new
                                                               {
                                                                   manId,
                                                                   page = input.Page,
                                                                   pageSize = input.PageSize
                                                               },trans);

            var result = new SearchResult<ArtikelItem>
            {
                Page = input.Page,
                PageSize = input.PageSize,
                TotalItems = count,
                Items = items
            };

            // The article numbers of this page limit the variant and EAN queries to those
            // articles.
            var arts = result.Items.Select(a => a.Artikelnummer).ToArray();

            var artClause = input.PageSize == 0 ? "" : " and a.Artikelnummer in @arts";
            // The inner join to ELBELORArtikel keeps only variants whose article row exists, and
            // the join to the display texts keeps only variants that have a text.
            sql = "select av.*, vt.AuspraegungText from ELBELORArtikelVarianten as av with (readuncommitted) "
                    + " inner join ELBELORArtikel as a with (readuncommitted) on a.Mandant = av.Mandant and a.Artikelnummer = av.Artikelnummer "
                    + " inner join ELBELORVariantenAnzeigeTexte as vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID "
                    + " where av.Mandant = @manId " + artClause;
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("with (readuncommitted)", "");

            var vvs = conn.QueryWithUserFields<ArtikelVariantenItem>(sql, null,
                                                                       new
                                                                       {
                                                                           manId,
                                                                           arts
                                                                       }, trans);

            foreach (var art in result.Items)
            {
                art.Varianten = vvs.Where(v => v.Artikelnummer == art.Artikelnummer).ToList();
            }

            // Without the labelling flag the method returns here and ArtikelEans is not assigned.
            if (!DatabaseState.HasEttiketierung) return result;

            // abaArtikelEan refers to the article through its column Artikel rather than
            // Artikelnummer, and the in-memory match below uses that column as well.
            sql = "select av.* from abaArtikelEan as av with (readuncommitted) " +
                  "inner join ELBELORArtikel a with (readuncommitted) on a.Mandant = av.Mandant and a.Artikelnummer = av.Artikel " +
                  " where av.Mandant = @manId " + artClause;
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("with (readuncommitted)", "");

            var ans = conn.QueryWithUserFields<ArtikelEANItem>(sql, null,
                                                                       new
                                                                       {
                                                                           manId,
                                                                           arts
                                                                       }, trans);

            foreach (var art in result.Items)
            {
                art.ArtikelEans = ans.Where(a => a.Artikel == art.Artikelnummer).ToList();
            }

            return result;
        }

        /// <summary>
        /// Takes the entries from SammelmappeDaten.GetForArtikel for one article variant, skips
        /// those with a blank Quelle, and reads the file at each Quelle path completely into Bild.
        /// </summary>
        public static IEnumerable<ArtikelPicturetem> GetPictures(IDbConnection conn, IDbTransaction trans, short manId,
                                                                 string artikelnummer, int auspraegungId)



        {
            var res = new List<ArtikelPicturetem>();

            var arts = SammelmappeDaten.GetForArtikel(conn, trans, manId, artikelnummer, auspraegungId);

            foreach (var art in arts.Where(a => !string.IsNullOrWhiteSpace(a.Quelle)))
            {
                // Any exception while building an entry, such as a missing or unreadable file,
                // drops only that entry; the result holds the readable pictures and may be empty.
                try
                {
                    var item = new ArtikelPicturetem
                    {
                        Artikelnummer = artikelnummer,
                        AuspraegungId = auspraegungId,
                        Titel = art.Titel,
                        Bild = File.ReadAllBytes(art.Quelle)
                    };
                    res.Add(item);
                }
                catch (Exception)
                {
                }
            }

            return res;
        }

        /// <summary>
        /// Overwrites USER_MdeMemo of one article inside the given transaction; if the article does
        /// not exist, no row is updated and no error is raised.
        /// </summary>
        public static void UpdateMemo(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, string memo)
        {
            var sql = "update ELBELORArtikel set USER_MdeMemo = @memo where Mandant = @manId and Artikelnummer = @artikelnummer";

            conn.Execute(sql,
                         new
                         {
                             manId,
                             artikelnummer,
                             memo
                         }, trans);
        }

        /// <summary>
        /// Looks up the ELBELORPpsArtikelSplit rows whose source is the given article variant,
        /// loads the target articles, and attaches to each target only the variants named as split
        /// targets.
        /// </summary>
        public static IEnumerable<ArtikelItem> GetSplitArtikeln(IDbConnection conn, IDbTransaction trans,
                                                                short manId, string artikelnummer,int auspraegungId)
        {
            var sql = "select * from ELBELORPpsArtikelSplit with (readuncommitted) where Mandant = @manId and ArtikelnummerQuelle = @artikelnummer and AuspraegungIDQuelle = @auspraegungId";

            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("with (readuncommitted)", "");

            var items = conn.Query<PpsArtikelSplitItem>(sql,
                                                        new
                                                        {
                                                            manId,
                                                            artikelnummer,
                                                            auspraegungId
                                                        }, trans);

            // An article with no split rows yields an empty sequence, and the article and variant
            // queries are not run.
            if (!items.Any()) return  Enumerable.Empty<ArtikelItem>(); //Keine Split Artikel vorhanden

            sql = "select * from ELBELORArtikel with (readuncommitted) where Mandant = @manId and artikelnummer in @arts";
            // The target article numbers and target variant ids are taken from the split rows in
            // the same order.
            var arts = items.Select(a => a.ArtikelnummerSplit).ToArray();
            var auspraegungIds = items.Select(a => a.AuspraegungIDSplit).ToArray();

            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("with (readuncommitted)", "");

            var result = conn.QueryWithUserFields<ArtikelItem>(sql, null,
                                                               new
                                                               {
                                                                   manId,
                                                                   arts
                                                               }, trans).ToList();

            // Variants are read by article and variant id separately; only the pairs of a split
            // row are attached below.
            sql = " select av.*, vt.AuspraegungText from ELBELORArtikelVarianten as av with (readuncommitted) "
                        + " inner join ELBELORVariantenAnzeigeTexte as vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID "
                        + " where av.Mandant = @manId and av.Artikelnummer in @arts and av.AuspraegungID in @vars";
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("with (readuncommitted)", "");

            var vars = conn.QueryWithUserFields<ArtikelVariantenItem>(sql, null,
                                                                       new
                                                                       {
                                                                           manId,
                                                                           arts,
                                                                           vars= auspraegungIds
                                                                       },trans);

            foreach (var item in result)
            {
                // Example: for split rows (B, 1) and (C, 2), the query can also return B with
                // variant 2; the pair check keeps only B/1 for B and C/2 for C.
                item.Varianten = vars.Where(a => a.Artikelnummer == item.Artikelnummer && items.Any(s => s.ArtikelnummerSplit == a.Artikelnummer && s.AuspraegungIDSplit == a.AuspraegungID)).ToList();
            }

            return result;
        }

        /// <summary>
        /// Returns the rows of Typ 0 in abaArtikelLadungstraeger for one article variant; when
        /// HasRvb is false it returns an empty sequence without querying. This SQL has no
        /// readuncommitted hint, so there is no SQLite replacement step.
        /// </summary>
        public static IEnumerable<ArtikelLadungstraegerItem> GetArtikelLadungstraeger(IDbConnection conn, IDbTransaction trans,
                                                                                      short manId, string artikelnummer, int auspraegungId)
        {
            if (!DatabaseState.HasRvb) return Enumerable.Empty<ArtikelLadungstraegerItem>(); //Keine RVB Installation vorhanden

            var sql = "select * from abaArtikelLadungstraeger where Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Typ = 0";

            var items = conn.Query<ArtikelLadungstraegerItem>(sql,
                                                              new
                                                              {
                                                                  manId,
                                                                  artikelnummer,
                                                                  auspraegungId
                                                              }, trans);
            if (!items.Any()) return  Enumerable.Empty<ArtikelLadungstraegerItem>(); //keine Ladungsträger definiert

            return items;
        }

        /// <summary>
        /// Projection of the first Search query, holding one article number and one variant id per
        /// matching row.
        /// </summary>
        private class ArtikelSearchItem
        {
            public string Artikelnummer { get; set; }

            public int AuspraegungId { get; set; }
        }
    }
}
