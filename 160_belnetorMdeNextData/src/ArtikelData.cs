/*
 * Reads articles of one Mandant with their variants and, when the DatabaseState labelling flag
 * HasEttiketierung is set, their extra EAN rows; it also loads pictures, split articles and load
 * carriers, and writes the memo field. Search first runs a narrow query that yields article number
 * and variant id pairs, then loads the full article rows, then the matching variants and EANs, and
 * attaches them to each article by article number; Get and GetAll follow the same
 * article-then-variants pattern. SQL Server readuncommitted hints are removed when the engine is
 * MySQL, and paging uses OFFSET/FETCH or LIMIT/OFFSET to match.
 */
using belnetor.Data;
using Dapper;
using System.Data;
using System.Text;

namespace belnetor.MdeNext.Data;

public static class ArtikelData
{
    /// <summary>
    /// One row of the first search query: a matching article number and variant id; an article
    /// appears once per matching variant, and again for each extra EAN row when the EAN join is
    /// active.
    /// </summary>
    private class ArtikelSearchItem
    {
        public string Artikelnummer { get; set; } = "";
        public int AuspraegungId { get; set; }
    }

    /// <summary>
    /// Falls back to GetAll when the search text is blank. Otherwise article number and Matchcode
    /// are matched against the raw text and the EAN columns against the text without one leading
    /// zero, all as substring LIKE patterns, and the article-variant rows are paged in article
    /// number order.
    /// </summary>
    public static SearchResult<ArtikelItem> Search(IDbConnection conn, IDbTransaction trans, short manId, SearchParameters input)
    {
        DatabaseState.Init(conn);

        if (string.IsNullOrWhiteSpace(input.Search))
        {
            return GetAll(conn, trans, manId, input);
        }

        var b = new StringBuilder();
        // The inner join to the display texts means only variants that have a text row can be
        // found.
        b.Append(" select a.Artikelnummer, av.AuspraegungId from ELBELORArtikelVarianten av with (readuncommitted)");
        b.Append(" inner join ELBELORVariantenAnzeigeTexte vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID");
        b.Append(" inner join ELBELORArtikel a with (readuncommitted) on av.Mandant = a.Mandant and av.Artikelnummer = a.Artikelnummer");
        if (DatabaseState.HasEttiketierung)
        {
            // A left join, so articles without rows in abaArtikelEAN still match through their
            // other columns.
            b.Append(" left join abaArtikelEAN ae with (readuncommitted) on av.Mandant = ae.Mandant and av.Artikelnummer = ae.Artikel and av.AuspraegungID = ae.AuspraegungID");
        }

        b.Append(" where a.Mandant = @manId ");

        if (!string.IsNullOrWhiteSpace(input.Search))
        {
            b.Append(" and (a.Artikelnummer like @inputArtikel or a.Matchcode like @inputArtikel or av.EANNummer like @input ");

            if (DatabaseState.HasRvb)
            {
                // With the HasRvb flag three further EAN columns of the article take part in the
                // match.
                b.Append(" or a.USER_EANHandelseinheit like @input or a.USER_EANPalette like @input or a.USER_EANUnterVP like @input");
            }

            if (DatabaseState.HasEttiketierung)
            {
                b.Append(" or ae.EANNummer like @input");
            }

            b.Append(")");
        }

        // Page 0 becomes 1 and PageSize 0 becomes 100, written back into input so the caller sees
        // the values actually used.
        if (input.Page == 0)
        {
            input.Page = 1;
        }

        if (input.PageSize == 0)
        {
            input.PageSize = 100;
        }


        if (conn.DBEngine() == DatabaseEngine.MySQL)
        {
            b.Replace("with (readuncommitted)", "");
        }

        // The leading zero is dropped only for the EAN comparisons and only when the text is
        // longer than one character, e.g. 04012345 is matched as %04012345% against number and
        // Matchcode but as %4012345% against the EAN columns.
        var search = input.Search;
        if (!string.IsNullOrWhiteSpace(search) && search.Length > 1 && search.StartsWith("0"))
            search = search.Substring(1);

        // The offset is (page - 1) * pageSize, e.g. page 3 with 100 per page skips 200 rows;
        // paging counts joined article-variant rows, not distinct articles.
        if (conn.DBEngine() == DatabaseEngine.MySQL)
        {
            b.Append(" order by a.Artikelnummer LIMIT @pageSize OFFSET (@page - 1) * @pageSize;");
        }
        else
        {
            b.Append(" order by a.Artikelnummer OFFSET (@page - 1) * @pageSize ROWS FETCH NEXT @pageSize ROWS ONLY;");
        }

        // inputArtikel carries the original text and input the zero-stripped text, matching the
        // two placeholder names in the where clause.
        var dbsts = conn.Query<ArtikelSearchItem>(b.ToString(), new { manId, inputArtikel = "%" + input.Search + "%", input = "%" + search + "%", page = input.Page, pageSize = input.PageSize });

        // TotalItems counts the distinct article numbers among the rows returned, so an article
        // found through several variants counts once.
        var result = new SearchResult<ArtikelItem>
        {
            Page = input.Page,
            PageSize = input.PageSize,
            TotalItems = dbsts.Select(a => a.Artikelnummer).Distinct().Count(),
        };

        // With no hits the result is returned with only Page, PageSize and TotalItems set.
        if (!dbsts.Any())
        {
            return result;
        }

        // die exakt eingegebene Nummer hat Vorrang gegenueber der Suche uber die Matchcode und EAN-Nummer
        if (dbsts.Any(a => a.Artikelnummer == input.Search))
            dbsts = dbsts.Where(a => a.Artikelnummer == input.Search);

        // These distinct lists restrict the later variant and EAN queries to the articles and
        // variant ids that the search actually produced.
        var artikeln = dbsts.Select(a => a.Artikelnummer).Distinct().ToArray();
        var varianten = dbsts.Select(a => a.AuspraegungId).Distinct().ToArray();

        var sql = "select * from ELBELORArtikel as a with (readuncommitted) where Mandant = @manId and Artikelnummer in @arts";
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        var erg = conn.QueryWithUserFields<ArtikelItem>(sql, new { manId, arts = dbsts.Select(a => a.Artikelnummer).ToArray() });
        sql = " select av.*, vt.AuspraegungText from ELBELORArtikelVarianten as av with (readuncommitted) " +
               " inner join ELBELORVariantenAnzeigeTexte as vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID" +
               " where av.Mandant = @manId and av.Artikelnummer in @arts and av.AuspraegungID in @varIds";
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        // Only variants whose ids came from the search rows are loaded, each with its display
        // text.
        var varis = conn.Query<ArtikelVariantenItem>(sql, new { manId, arts = artikeln, varIds = varianten });

        foreach (var art in erg)
        {
            // Variants are assigned to each article by comparing article numbers in memory.
            art.Varianten = varis.Where(v => v.Artikelnummer == art.Artikelnummer).ToList();
        }

        if (DatabaseState.HasEttiketierung)
        {
            // EAN rows are loaded for the same article numbers and variant ids as the variants.
            sql = "select * from abaArtikelEAN as ae with (readuncommitted) WHERE ae.Mandant = @manId and ae.Artikel in @arts and ae.AuspraegungID in @varIds";
            if (conn.DBEngine() == DatabaseEngine.MySQL)
                sql = sql.Replace("with (readuncommitted)", "");

            var eans = conn.Query<ArtikelEANItem>(sql, new { manId, arts = artikeln, varIds = varianten });
            foreach (var art in erg)
            {
                art.ArtikelEans = eans.Where(e => e.Artikel == art.Artikelnummer).ToList();
            }
        }

        // When the text equals a variant's EANNummer exactly, only articles owning such a variant
        // are kept, the same preference for an exact hit as for the article number above.
        if (!string.IsNullOrWhiteSpace(input.Search) && erg.Any(a => a.Varianten.Any(e => e.EANNummer == input.Search)))
            erg = erg.Where(a => a.Varianten.Any(e => e.EANNummer == input.Search));

        result.Items = erg;

        return result;
    }

    /// <summary>
    /// Loads the listed articles with all of their variants; numbers that do not exist for the
    /// Mandant are simply absent from the result.
    /// </summary>
    public static IEnumerable<ArtikelItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string[] artiklen)
    {
        DatabaseState.Init(conn);

        var sql = "select * from ELBELORArtikel with (readuncommitted) where Mandant = @manId and Artikelnummer in @artiklen";
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");
        var erg = conn.QueryWithUserFields<ArtikelItem>(sql, new { manId, artiklen }, trans);
        // artiklen is replaced by the numbers actually found, so the variant query asks only for
        // existing articles.
        artiklen = erg.Select(a => a.Artikelnummer).ToArray();

        sql = " select av.*, vt.AuspraegungText from ELBELORArtikelVarianten as av with (readuncommitted)" +
              " inner join ELBELORVariantenAnzeigeTexte as vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID" +
              " where av.Mandant = @manId and av.Artikelnummer in @artiklen";
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        var varis = conn.QueryWithUserFields<ArtikelVariantenItem>(sql, new { manId, artiklen }, trans);

        foreach (var art in erg)
        {
            art.Varianten = varis.Where(v => v.Artikelnummer == art.Artikelnummer).ToList();
        }

        return erg;
    }

    /// <summary>
    /// Pages through all articles of the Mandant in article number order, with Page 0 treated as 1
    /// and PageSize 0 as 200, then attaches variants and, with the labelling flag, EAN rows for
    /// just the articles on that page.
    /// </summary>
    public static SearchResult<ArtikelItem> GetAll(IDbConnection conn, IDbTransaction trans, short manId, SearchParameters input)
    {
        DatabaseState.Init(conn);

        var sql = "select * from ELBELORArtikel a with (readuncommitted) where Mandant = @manId";
        if (conn.DBEngine() == DatabaseEngine.MySQL)
        {
            sql += " order by a.Artikelnummer LIMIT @pageSize OFFSET (@page - 1) * @pageSize;";
        }
        else
        {
            sql += " order by a.Artikelnummer OFFSET (@page - 1) * @pageSize ROWS FETCH NEXT @pageSize ROWS ONLY;";
        }

        if (input.Page == 0)
        {
            input.Page = 1;
        }

        if (input.PageSize == 0)
        {
            input.PageSize = 200;
        }

        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        var erg = conn.QueryWithUserFields<ArtikelItem>(sql, new { manId, page = input.Page, pageSize = input.PageSize }, trans);

        // TotalItems is the number of articles on this page.
        var result = new SearchResult<ArtikelItem>
        {
            Page = input.Page,
            PageSize = input.PageSize,
            TotalItems = erg.Count(),
            Items = erg
        };

        var artikeln = result.Items.Select(a => a.Artikelnummer).ToArray();

        // PageSize is nonzero after the default above, so the variant and EAN queries are limited
        // to the page's article numbers.
        var clause = input.PageSize != 0
            ? " and a.Artikelnummer in @arts"
            : "";

        sql = "select av.*, vt.AuspraegungText from ELBELORArtikelVarianten as av with (readuncommitted) " +
                     " inner join ELBELORArtikel as a with (readuncommitted) on a.Mandant = av.Mandant and a.Artikelnummer = av.Artikelnummer" +
                     " inner join ELBELORVariantenAnzeigeTexte as vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID" +
                     " where av.Mandant = @manId " + clause;
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        var varis = conn.QueryWithUserFields<ArtikelVariantenItem>(sql, new { manId, arts = artikeln }, trans);

        foreach (var art in result.Items)
        {
            art.Varianten = varis.Where(v => v.Artikelnummer == art.Artikelnummer).ToList();
        }

        if (!DatabaseState.HasEttiketierung)
            return result;

        // abaArtikelEan links to the article through its Artikel column rather than Artikelnummer.
        sql = "select av.* from abaArtikelEan as av with (readuncommitted) " +
                  " inner join ELBELORArtikel a with (readuncommitted) on a.Mandant = av.Mandant and a.Artikelnummer = av.Artikel" +
                  " where av.Mandant = @manId " + clause;
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        var eans = conn.Query<ArtikelEANItem>(sql, new { manId, arts = artikeln }, trans);

        foreach (var art in result.Items)
        {
            art.ArtikelEans = eans.Where(v => v.Artikel == art.Artikelnummer).ToList();
        }

        return result;
    }

    /// <summary>
    /// Builds one picture per Sammelmappe entry with a non-blank Quelle by reading the whole file
    /// at that path into Bild; an entry whose file read throws is left out and the loop goes on
    /// with the rest.
    /// </summary>
    public static IEnumerable<ArtikelPicturetem> GetPictures(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId)
    {
        var erg = new List<ArtikelPicturetem>();
        var sms = SammelmappeDaten.GetForArtikel(conn, trans, manId, artikelnummer, auspraegungId).Where(a => !string.IsNullOrWhiteSpace(a.Quelle));
        foreach (var item in sms)
        {
            try
            {
                var pi = new ArtikelPicturetem
                {
                    Artikelnummer = artikelnummer,
                    AuspraegungId = auspraegungId,
                    Titel = item.Titel,
                    Bild = File.ReadAllBytes(item.Quelle)
                };

                erg.Add(pi);
            }
            catch (Exception)
            {
            }
        }

        return erg;
    }

    /// <summary>
    /// Overwrites USER_MdeMemo of one article; when the number does not exist for the Mandant no
    /// row changes.
    /// </summary>
    public static void UpdateMemo(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, string memo)
    {
        var tdp = "update ELBELORArtikel set USER_MdeMemo = @memo where Mandant = @manId and Artikelnummer = @artikelnummer";

        conn.Execute(tdp, new { manId, artikelnummer, memo }, trans);
    }

    /// <summary>
    /// Returns the target articles of the split rows for one source article and variant, each
    /// carrying only the variants named in those rows; returns null rather than an empty sequence
    /// when there are no split rows.
    /// </summary>
    public static IEnumerable<ArtikelItem> GetSplitArtikeln(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId)
    {
        var sql = "select * from ELBELORPpsArtikelSplit with (readuncommitted) where Mandant = @manId and ArtikelnummerQuelle = @artikelnummer and AuspraegungIDQuelle = @auspraegungId";
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        var splits = conn.Query<PpsArtikelSplitItem>(sql,
            new
            {
                manId,
                artikelnummer,
                auspraegungId,
            },
            trans);

        if (!splits.Any())
            return null;

        sql = "select * from ELBELORArtikel with (readuncommitted) where Mandant = @manId and artikelnummer in @arts";
        var arts = splits.Select(a => a.ArtikelnummerSplit).ToArray();
        var vars = splits.Select(a => a.AuspraegungIDSplit).ToArray();
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        var erg = conn.QueryWithUserFields<ArtikelItem>(sql, new { manId, arts }, trans);
        // Each split's article and variant are matched as a pair, e.g. two splits give
        // (av.Artikelnummer = @art0 and av.AuspraegungID = @var0) or (av.Artikelnummer = @art1 and
        // av.AuspraegungID = @var1), so a variant id is never combined with another split's
        // article.
        sql = " select av.*, vt.AuspraegungText from ELBELORArtikelVarianten as av with (readuncommitted) " +
                " inner join ELBELORVariantenAnzeigeTexte as vt with (readuncommitted) on av.Mandant = vt.Mandant and av.AuspraegungID = vt.AuspraegungID" +
                " where av.Mandant = @manId and (" + string.Join(" or ", splits.Select((p, k) => $"(av.Artikelnummer = @art{k} and av.AuspraegungID = @var{k})")) + ")";
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        // The names art0/var0, art1/var1 and so on are added in the same enumeration order as the
        // index k used to build the SQL, so each placeholder gets its own split's values.
        var pairParams = new DynamicParameters(new { manId });
        var n = 0;
        foreach (var s in splits)
        {
            pairParams.Add("art" + n, s.ArtikelnummerSplit);
            pairParams.Add("var" + n, s.AuspraegungIDSplit);
            n++;
        }

        var varis = conn.QueryWithUserFields<ArtikelVariantenItem>(sql, pairParams, trans);
        foreach (var item in erg)
        {
            item.Varianten = varis.Where(a => a.Artikelnummer == item.Artikelnummer).ToList();
        }

        return erg;
    }

    /// <summary>
    /// Returns the load carrier rows of Typ 0 for one article variant, or an empty sequence when
    /// the HasRvb flag is off or no rows exist.
    /// </summary>
    public static IEnumerable<ArtikelLadungstraegerItem> GetArtikelLadungstraeger(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId)
    {
        // This method does not call DatabaseState.Init, so HasRvb reads whatever state an earlier
        // Init left.
        if (!DatabaseState.HasRvb)
            return Enumerable.Empty<ArtikelLadungstraegerItem>();

        var sql = "select * from abaArtikelLadungstraeger with (readuncommitted) where Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Typ = 0";
        if (conn.DBEngine() == DatabaseEngine.MySQL)
            sql = sql.Replace("with (readuncommitted)", "");

        var erg = conn.Query<ArtikelLadungstraegerItem>(sql,
            new
            {
                manId,
                artikelnummer,
                auspraegungId,
            },
            trans);

        if (!erg.Any())
            return Enumerable.Empty<ArtikelLadungstraegerItem>();

        return erg;
    }
}
