/*
 * Reads one article of a Mandant together with its child data. Get queries the ELBELORArtikel row
 * first and, only when it exists, runs three more queries for variants, bill of materials lines
 * and descriptions. Each of those uses the same Mandant, article number, connection and
 * transaction, and its result is attached as a list. Every query uses the readuncommitted table
 * hint, so uncommitted rows of other transactions can appear in the result.
 */
namespace belnetor.Shared.Data
{
  using System.Collections.Concurrent;
  using System.Collections.Generic;
  using System.Data;
  using System.Linq;
  using Dapper;
  using NLog;

  public static class ArtikelData
  {
    private static readonly ConcurrentDictionary<string, ArtikelItem> _cacheArt = new ConcurrentDictionary<string, ArtikelItem>();

    private static List<ArtikelVariantItem> GetVarianten(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer)
    {
      // Variants come back ordered by AuspraegungId, so the list order is stable across calls.
      var sql = $"select * from ELBELORArtikelVarianten with (readuncommitted) where Mandant=@Mandant and Artikelnummer=@artikelnummer order by AuspraegungId";
      var param = new { Mandant = manId, artikelnummer };
      return DapperIntegration.QueryWithUserFields<ArtikelVariantItem>(conn, sql, param, transaction).ToList();
    }

    private static List<ArtikelStuecklisteItem> GetStueckliste(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer)
    {
      // The article is matched against the Stueckliste column, so the rows returned are the lines
      // of the bill of materials this article heads, in Sortierung order.
      var sql = $"select * from ELBELORArtikelStueckliste with (readuncommitted) where Mandant=@Mandant and Stueckliste=@artikelnummer order by Sortierung";
      var param = new { Mandant = manId, artikelnummer };
      return DapperIntegration.QueryWithUserFields<ArtikelStuecklisteItem>(conn, sql, param, transaction).ToList();
    }

    private static List<ArtikelBezeichnungItem> GetBezeichnungen(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer)
    {
      var sql = $"select * from ELBELORArtikelBezeichnung with (readuncommitted) where Mandant=@Mandant and Artikelnummer=@artikelnummer order by Sprache";
      var param = new { Mandant = manId, artikelnummer };
      return DapperIntegration.QueryWithUserFields<ArtikelBezeichnungItem>(conn, sql, param, transaction).ToList();
    }

    #region Get
    public static ArtikelItem Get(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer, bool cache = true)
    {
      var sql = $"select * from ELBELORArtikel with (readuncommitted) where Mandant=@Mandant and Artikelnummer=@artikelnummer";
      var param = new { Mandant = manId, artikelnummer };
      // A missing article returns null before any child query runs; a found one costs four round
      // trips in total.
      var item = DapperIntegration.QueryWithUserFieldsFirstOrDefault<ArtikelItem>(conn, sql, param, transaction);
      if (item == null)
        return null;

      item.Varianten = GetVarianten(conn, transaction, manId, artikelnummer);
      item.Stueckliste = GetStueckliste(conn, transaction, manId, artikelnummer);
      item.Bezeichnungen = GetBezeichnungen(conn, transaction, manId, artikelnummer);

      return item;
    }
    #endregion Get
  }
}
