/*
 * Loads records from ELBELORPpsFaBelege with their positions and, for time recording, the
 * abaMdeRueckmeldungen rows of one employee. Each loader runs a header query and collects the
 * BelIDs. It then fetches all positions or feedback rows for those IDs in one further query and
 * attaches them to each header by matching the ID in memory. The shared header and position
 * statements exist in a T-SQL form and a SQLite form. Some loaders choose between them through
 * conn.DBEngine(); the others use T-SQL text only.
 */
using System.Data;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data;

public static class FaBelegData
{
    /// <summary>
    /// Header query for SQL Server, capped at 500 rows and read with readuncommitted hints. The
    /// unit is the storage unit, or the base unit when that is null. The decimal places follow the
    /// storage unit only when it is set and non-empty.
    /// </summary>
    const string tsqlHead = 
                            "select top 500 " +
                            " b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
                            " isnull(a.Lagermengeneinheit, a.Basismengeneinheit) as Lagermengeneinheit, " +
                            " case when isnull(a.Lagermengeneinheit, '') != '' then a.DezimalstellenLager else a.DezimalstellenBasis end as DezimalstellenLager, " +
                            " b.IstBeendet, b.IstEingelastet, b.Memo " +
                            " from ELBELORPpsFaBelege as b with (readuncommitted) " +
                            " inner join ELBELORArtikel as a with (readuncommitted) " +
                            " on b.Mandant = a.Mandant and b.Artikelnummer = a.Artikelnummer ";
    /// <summary>
    /// Same columns as tsqlHead in SQLite syntax, using ifnull, with no hints and no row cap.
    /// </summary>
    const string sqliteHead = "select " +
                            " b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
                            " ifnull(a.Lagermengeneinheit, a.Basismengeneinheit) as Lagermengeneinheit, " +
                            " case when ifnull(a.Lagermengeneinheit, '') != '' then a.DezimalstellenLager else a.DezimalstellenBasis end as DezimalstellenLager, " +
                            " b.IstBeendet, b.IstEingelastet, b.Memo " +
                            " from ELBELORPpsFaBelege as b " +
                            " inner join ELBELORArtikel as a on b.Mandant = a.Mandant and b.Artikelnummer = a.Artikelnummer ";

    /// <summary>
    /// Joins each position with its optional work-step row. RessourceNummerAg comes from the
    /// work-step row when there is one and from the position otherwise. BelAGPosID is null for
    /// positions without a work-step row.
    /// </summary>
    const string tsqlPositions = " select p.*, isnull(pAg.RessourceNummerAg, p.RessourceNummerAg) as RessourceNummerAg, pAg.BelAGPosID " +
	                    " from ELBELORPpsFaBelegePositionen as p with (readuncommitted) " +
                        " left join ELBELORPpsFaBelegeAGPositionen as pAG with (readuncommitted) " +
                        "    on p.Mandant = pAg.Mandant and p.BelPosID = pAG.BelPosID";
    const string sqlitePositions = " select p.*, ifnull(pAg.RessourceNummerAg, p.RessourceNummerAg) as RessourceNummerAg, pAg.BelAGPosID " +
        " from ELBELORPpsFaBelegePositionen as p " +
        " left join ELBELORPpsFaBelegeAGPositionen as pAG " +
        "    on p.Mandant = pAg.Mandant and p.BelPosID = pAG.BelPosID";
    
    /// <summary>
    /// Lists the tenant's headers with IstBeendet = 0 and IstEingelastet = -1, pages them in
    /// memory, and attaches one employee's feedback rows to the items on the page. The employee
    /// number is selected as a constant column, so every item carries it.
    /// </summary>
    public static SearchResult<FaBelegZeitItem> Search(IDbConnection conn, IDbTransaction trans, short manId, string mitarbeiterNummer, SearchParameters input)
    {
        var sql = "";
        if (conn.DBEngine() == DatabaseEngine.SQLite)
        {
	        sql = "select " +
	              " b.Mandant, b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
	              " @mitarbeiterNummer as Mitarbeiternummer " +
	              " from ELBELORPpsFaBelege as b " +
	              " where b.Mandant = @Mandant and b.IstBeendet = 0 and b.IstEingelastet = -1";
        }
        else
        {
	        sql = "select " +
	              " b.Mandant, b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
	              " @mitarbeiterNummer as Mitarbeiternummer " +
	              " from ELBELORPpsFaBelege as b with (readuncommitted) " +
	              " where b.Mandant = @Mandant and b.IstBeendet = 0 and b.IstEingelastet = -1";
        }
        // The search text is bound unchanged as the like pattern for Matchcode, Projekt and the
        // BelId cast to text, so matching follows whatever wildcards the text contains.
        if (!string.IsNullOrWhiteSpace(input.Search))
        {
            sql += " and (b.Matchcode like @input or b.Projekt like @input or cast(b.BelId as varchar(100)) like @input)";
        }

        var queryParams = new
        {
            Mandant = manId,
            mitarbeiterNummer,
            input = input.Search
        };

        var items = conn.Query<FaBelegZeitItem>(sql, queryParams, trans);
        // All matching rows are fetched before paging. A Page or PageSize of 0 is replaced with 1
        // or 100 on the caller's input object. Example: Page 3 with PageSize 100 skips 200 rows
        // and takes the next 100, while TotalItems counts every fetched row.
        if (input.Page == 0)
            input.Page = 1;
        if (input.PageSize == 0)
            input.PageSize = 100;

        var result = new SearchResult<FaBelegZeitItem>
        {
            Page = input.Page,
            PageSize = input.PageSize,
            TotalItems = items.Count(),
            Items = items.Skip((input.Page - 1) * input.PageSize).Take(input.PageSize).ToArray()
        };

        // Feedback rows are fetched only for the IDs on the current page, in one query whose in
        // list Dapper expands from the array.
        var faBelIds = result.Items.Select(f => f.BelId).ToArray();
        var alleMdeRueckmeldungen = conn.Query<MdeRueckMeldungenItem>("select * from abaMdeRueckmeldungen where Mandant = @manId and ReferenzBelID in @faBelIds and Mitarbeiternummer = @mitarbeiterNummer",
            new
            {
                manId,
                faBelIds,
                mitarbeiterNummer
            }, trans);

        // Each item scans the whole feedback result and gets its own list, which is empty when no
        // ReferenzBelID matches.
        foreach (var fa in result.Items)
        {
            fa.MdeRueckmeldungen = alleMdeRueckmeldungen.Where(p => p.ReferenzBelID == fa.BelId).ToList();
        }
        
        return result;
    }

    /// <summary>
    /// Same selection as Search but without paging: the T-SQL form returns at most 500 rows, the
    /// SQLite form returns all of them, and feedback rows are attached to every returned item.
    /// </summary>
    public static IEnumerable<FaBelegZeitItem> GetFaBelegeZeits(IDbConnection conn, IDbTransaction trans, short manId, string mitarbeiterNummer, string search)
    {
        var sql = "";
        if (conn.DBEngine() == DatabaseEngine.SQLite)
        {
            sql = "select " +
                  " b.Mandant, b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
                  " @mitarbeiterNummer as Mitarbeiternummer " +
                  " from ELBELORPpsFaBelege as b " +
                  " where b.Mandant = @Mandant and b.IstBeendet = 0 and b.IstEingelastet = -1";
        }
        else
        {
            sql = "select top 500 " +
                  " b.Mandant, b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
                  " @mitarbeiterNummer as Mitarbeiternummer " +
                  " from ELBELORPpsFaBelege as b with (readuncommitted) " +
                  " where b.Mandant = @Mandant and b.IstBeendet = 0 and b.IstEingelastet = -1";
        }
        if (!string.IsNullOrWhiteSpace(search))
        {
            sql += " and (b.Matchcode like @input or b.Projekt like @input or cast(b.BelId as varchar(100)) like @input)";
        }

        var queryParams = new
        {
            Mandant = manId,
            mitarbeiterNummer,
            input = search
        };

        var items = conn.Query<FaBelegZeitItem>(sql, queryParams, trans);

        var faBelIds = items.Select(f => f.BelId).ToArray();
        var alleMdeRueckmeldungen = conn.Query<MdeRueckMeldungenItem>("select * from abaMdeRueckmeldungen where Mandant = @manId and ReferenzBelID in @faBelIds and Mitarbeiternummer = @mitarbeiterNummer",
            new
            {
                manId,
                faBelIds,
                mitarbeiterNummer
            }, trans);

        foreach (var fa in items)
        {
            fa.MdeRueckmeldungen = alleMdeRueckmeldungen.Where(p => p.ReferenzBelID == fa.BelId).ToList();
        }

        return items;
    }
    
    /// <summary>
    /// Loads the headers named in faBelids with the statement for the connection's engine. It then
    /// loads all their positions in a second query with the same parameters and assigns them to
    /// headers by BelID. An ID without a header row is absent from the result, and so is one whose
    /// article has no ELBELORArtikel row, because of the inner join.
    /// </summary>
    public static IEnumerable<FaBelegItem> Get(IDbConnection conn, IDbTransaction trans, short manId, int[] faBelids)
    {
	    var engine = conn.DBEngine();
	    var sql = engine == DatabaseEngine.SQLite ? sqliteHead : tsqlHead;

        sql += " where b.Mandant = @manId and b.BelId in @faBelids";

        var queryParams = new
        {
            manId,
            faBelids
        };

        var betriebsDaten = conn.Query<FaBelegItem>(sql, queryParams, trans);

        sql = engine == DatabaseEngine.SQLite ? sqlitePositions : tsqlPositions;
        sql += " where p.Mandant = @manId and p.BelId in @faBelids";

        var alleFaBelegPositionItems = conn.Query<FaBelegPositionItem>(sql, queryParams, trans);

        foreach (var bel in betriebsDaten)
        {
            bel.Positions = alleFaBelegPositionItems.Where(a => a.BelID == bel.BelId).ToList();
        }
        
        return betriebsDaten;
    }
    
    /// <summary>
    /// Loads up to 500 matching headers of the tenant and their positions. Both statements are
    /// T-SQL only, and the position query takes its ID list from the headers just read.
    /// </summary>
    public static IEnumerable<FaBelegItem> Get(IDbConnection conn, IDbTransaction trans, short manId)
    {
        var sql = "select top 500 " +
                  " b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
                  " isnull(a.Lagermengeneinheit, a.Basismengeneinheit) as Lagermengeneinheit, " +
                  " case when isnull(a.Lagermengeneinheit, '') != '' then a.DezimalstellenLager else a.DezimalstellenBasis end as DezimalstellenLager, " +
                  " b.IstBeendet, b.IstEingelastet, b.Memo " +
                  " from ELBELORPpsFaBelege as b with (readuncommitted) " +
                  " inner join ELBELORArtikel as a with (readuncommitted) " +
                  " on b.Mandant = a.Mandant and b.Artikelnummer = a.Artikelnummer where b.Mandant = @manId and b.IstBeendet = 0 and b.IstEingelastet = -1";

        var queryParams = new
        {
            manId
        };

        var betriebsDaten = conn.Query<FaBelegItem>(sql, queryParams, trans);

        // MSSQL with (readuncommitted)
        sql = " select p.*, isnull(pAg.RessourceNummerAg, p.RessourceNummerAg) as RessourceNummerAg, pAg.BelAGPosID " +
              " from ELBELORPpsFaBelegePositionen as p with (readuncommitted) " +
              " left join ELBELORPpsFaBelegeAGPositionen as pAG with (readuncommitted) " +
              "    on p.Mandant = pAg.Mandant and p.BelPosID = pAG.BelPosID where p.Mandant = @manId and p.BelId in @faBelIds";

        var alleFaBelegPositionItems = conn.Query<FaBelegPositionItem>(sql, new
        {
            manId,
            faBelIds = betriebsDaten.Select(f => f.BelId).ToArray()
        }, trans);

        foreach (var fa in betriebsDaten)
        {
            fa.Positions = alleFaBelegPositionItems.Where(p => p.BelID == fa.BelId).ToList();
			
        }
        
        return betriebsDaten;
    }

    /// <summary>
    /// Loads one header by BelId and returns null, skipping the position query, when no header row
    /// is found; otherwise its positions are attached. Both statements are T-SQL only.
    /// </summary>
    public static FaBelegItem Get(IDbConnection conn, IDbTransaction trans, short manId, int belId)
    {
        var sql = "select top 500 " +
                  " b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
                  " isnull(a.Lagermengeneinheit, a.Basismengeneinheit) as Lagermengeneinheit, " +
                  " case when isnull(a.Lagermengeneinheit, '') != '' then a.DezimalstellenLager else a.DezimalstellenBasis end as DezimalstellenLager, " +
                  " b.IstBeendet, b.IstEingelastet, b.Memo " +
                  " from ELBELORPpsFaBelege as b with (readuncommitted) " +
                  " inner join ELBELORArtikel as a with (readuncommitted) " +
                  " on b.Mandant = a.Mandant and b.Artikelnummer = a.Artikelnummer where b.Mandant = @manId and b.BelId = @belId";

        var belEntry = conn.QueryFirstOrDefault<FaBelegItem>(sql, new
        {
            manId,
            belId
        }, trans);

        if (belEntry == null)
            return null;

        sql = @" select p.*, isnull(pAg.RessourceNummerAg, p.RessourceNummerAg) as RessourceNummerAg, pAg.BelAGPosID 
                from ELBELORPpsFaBelegePositionen as p with (readuncommitted) 
                left join ELBELORPpsFaBelegeAGPositionen as pAG with (readuncommitted) 
                on p.Mandant = pAg.Mandant and p.BelPosID = pAG.BelPosID where p.Mandant = @manId and p.BelId = @belId";
        var belPosEntries = conn.Query<FaBelegPositionItem>(sql, new
        {
            manId,
            belId
        }, trans);

        belEntry.Positions = belPosEntries.ToList();
        return belEntry;
    }
    
    /// <summary>
    /// Loads one header and its positions with the statement for the connection's engine, then adds
    /// only this employee's feedback rows whose DatumZeitEnde is null. Returns null, with no
    /// further queries, when no header matches.
    /// </summary>
    public static FaBelegItem GetFaBeleg4Zeit(IDbConnection conn, IDbTransaction trans, short manId, int belId, string mitarbeiterNummer)
    {
	    var engine = conn.DBEngine();
	    var sql = engine == DatabaseEngine.SQLite ? sqliteHead : tsqlHead;

        sql += " where b.Mandant = @Mandant and b.BelId = @belId";

        var betriebsDaten = conn.QueryFirstOrDefault<FaBelegItem>(sql, new
        {
	        Mandant = manId,
	        belId
        }, trans);

        if (betriebsDaten == null)
            return null;

        sql = engine == DatabaseEngine.SQLite ? sqlitePositions : tsqlPositions;
        sql += " where p.Mandant = @Mandant and p.BelId = @belId";
        var positions = conn.Query<FaBelegPositionItem>(sql, new
        {
	        Mandant = manId,
	        belId
        }, trans);


        betriebsDaten.Positions = positions.ToList();
        

        sql = "select * from abaMdeRueckmeldungen where Mandant = @manId and ReferenzBelID = @belId and Mitarbeiternummer = @mitarbeiterNummer " +
              "and DatumZeitEnde is null";
		
        var mdeRueckmeldungen = conn.Query<MdeRueckMeldungenItem>(sql, new
        {
            manId,
            belId,
            mitarbeiterNummer
        }, trans);
		
        betriebsDaten.MdeRueckmeldungen = mdeRueckmeldungen.ToList();
        return betriebsDaten;
    }


    /// <summary>
    /// Returns what conn.Exists reports for ELBELORPpsArbeitsplaetze rows of the tenant with this
    /// Arbeitsplatznummer and Aktiv = -1.
    /// </summary>
    public static bool ArbeitsplatzActive(IDbConnection conn, IDbTransaction trans, short manId, string arbeitsplatznummer)
    {
	    return conn.Exists("ELBELORPpsArbeitsplaetze",
		    "Mandant = @manId and Arbeitsplatznummer = @arbeitsplatznummer and Aktiv = -1",
		    new { manId, arbeitsplatznummer }, trans);
    }
    /// <summary>
    /// Returns what conn.Exists reports for ELBELORPpsArbeitsgaenge rows of the tenant with this
    /// Arbeitsgangnummer and Aktiv = -1.
    /// </summary>
    public static bool ArbeitsgangActive(IDbConnection conn, IDbTransaction trans, short manId, string arbeitsgangnummer)
    {
	    return conn.Exists("ELBELORPpsArbeitsgaenge",
		    "Mandant = @manId and Arbeitsgangnummer = @arbeitsgangnummer and Aktiv = -1", 
		    new { manId, arbeitsgangnummer }, trans);
    }
}
