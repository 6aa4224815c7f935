/*
 * Reads Vorgaenge of the VK or EK tables, chosen by the vk flag. The flag also selects the account
 * kind D or K in ELBELORKontokorrent. GetItem loads one Vorgang with its positions. SearchOpened
 * builds a union of active accounts and Vorgaenge, filters it with a lowercased like pattern,
 * prefers unfulfilled rows and pages the list in memory.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Mde.Next.Data
{
    public static class VorgangData
    {
        public static VorgangItem GetItem(IDbConnection conn, IDbTransaction trans, short manId, bool vk, int vorId)
        {
            var a = vk ? "VK" : "EK";
            // Projektnummer is selected only for VK; for EK, null is selected under the same alias
            // so both map onto VorgangItem alike. A Vorgang whose recipient has no account of the
            // matching kind is not found.
            var sql = "select v.VorID, v.Mandant, v.Matchcode, v.Empfaenger, v.GGErfuellt, " + (vk ? "v.Projektnummer" : "null") + " as Projektnummer, k.Matchcode KtoMatchcode " +
                                                    " from ELBELOR" + a + "Vorgaenge v " +
                                                    " inner join ELBELORKontokorrent k on v.Mandant = k.Mandant and v.Empfaenger = k.Kto " +
                                                    " where v.Mandant = @manId and k.KtoArt = '" + (vk ? "D" : "K") + "' and v.VorID = @vorId";
            
            var vorgang = conn.QueryFirstOrDefault<VorgangItem>(sql, new { manId, vorId }, trans);
            // An unknown VorID, or one without a matching account, returns null without querying
            // positions.
            if (vorgang == null)
                return null;

            sql = "select * from ELBELOR" + a + "VorgaengePositionen where Mandant = @manId and vorId = @vorId";
            // The positions come from the same VK or EK prefix as the header and are read in a
            // second query.
            vorgang.Positionen = conn.Query<VorgangPositionItem>(sql, new { manId, vorId}, trans).ToList();
            return vorgang;
        }

        public static SearchResult<VorgangItem> SearchOpened(IDbConnection conn, IDbTransaction trans, short manId, bool vk, bool includeVorgang, bool onlyVorgang, bool openVorgang, SearchParameters input)
        {
            var abaTyp = vk ? "VK" : "EK";
            var ktoArt = vk ? "D" : "K";

            // The search text is lowercased and wrapped in %, then compared with like against
            // lowercased columns, giving a case-insensitive contains match. For example, "Ab"
            // becomes "%ab%". Blank input gives null, and in that case no like clause is added.
            var term = string.IsNullOrWhiteSpace(input.Search) ? null : "%" + input.Search.ToLower() + "%";

            var sql = "";
            if (!onlyVorgang)
            {
                // Accounts appear as pseudo rows with VorId 0, GGErfuellt 0 and a null match code,
                // with the account match code in KtoMatchcode. Only active accounts of the chosen
                // kind are included.
                sql +=  " select 0 VorId, k.Mandant, null as MatchCode, k.Kto as Empfaenger, 0 as GGErfuellt, null as Projektnummer, k.Matchcode KtoMatchcode, k.USER_MdeMemo Memo  from ELBELORKontokorrent k where k.Mandant = @manId " +
                    $"and k.KtoArt = '{ktoArt}' and k.Aktiv = -1";
                if (!string.IsNullOrWhiteSpace(input.Search))
                    sql += " and (lower(k.Kto) like @search or lower(k.Matchcode) like @search)";
            }


            if (includeVorgang)
            {
                // A plain union also removes duplicate rows across both parts. When onlyVorgang is
                // true and includeVorgang is false, the SQL text stays empty.
                if (!onlyVorgang)
                    sql += " union ";
                sql +=  " select v.VorID, v.Mandant, v.Matchcode, v.Empfaenger, v.GGErfuellt, " + (vk ? "v.Projektnummer" : "null") + " as Projektnummer, k.Matchcode KtoMatchcode, k.USER_MdeMemo Memo " +
                    $" from ELBELOR{abaTyp}Vorgaenge v inner join ELBELORKontokorrent k on v.Mandant = k.Mandant and v.Empfaenger = k.Kto where v.Mandant = @manId " +
                    $"and k.KtoArt = '{ktoArt}' and k.Aktiv = -1";
                // With openVorgang set, only Vorgaenge with GGErfuellt 0 are included.
                if (openVorgang)
                    sql += " and v.GGErfuellt = 0";

                if (!string.IsNullOrWhiteSpace(input.Search))
                {
                    sql += " and (lower(k.Kto) like @search or lower(k.Matchcode) like @search or cast(v.VorID as varchar(50)) like @search or lower(v.Matchcode) like @search)";
                }
            }

            var e = conn.Query<VorgangItem>(sql, new
            {
                manId,
                search = term
            }, trans);

            // If any row is unfulfilled, only unfulfilled rows are kept; otherwise every row is
            // kept. Account pseudo rows have GGErfuellt 0, so they always count as unfulfilled.
            var items = e.Any(a => !a.GGErfuellt) ? e.Where(a => !a.GGErfuellt).ToList() : e.ToList();
            if (!string.IsNullOrWhiteSpace(input.Search))
            {
                // Rows whose VorID or Empfaenger equals the search text exactly, ignoring case,
                // are appended even if the filter above dropped them. VorIDs already present are
                // skipped. For example, searching "1234" brings back a fulfilled Vorgang 1234
                // while open ones exist. Because every account row has VorID 0, an exact account
                // match is not appended once any account row is already listed.
                var searchList = e.Where(a =>
                    a.VorID.ToString().ToLower() == input.Search.ToLower() ||
                    a.Empfaenger.ToLower() == input.Search.ToLower());
                items.AddRange(searchList.Where(i => !items.Select(a => a.VorID).Contains(i.VorID)));
            }

            // Page 0 is treated as 1, and PageSize 0 returns every item. TotalItems counts the
            // rows before paging. Example: Page 3 with PageSize 10 skips 20 rows and takes 10.
            var sr = new SearchResult<VorgangItem>
            {
                Page = input.Page == 0 ? 1 : input.Page,
                PageSize = input.PageSize,
                TotalItems = items.Count,
            };

            sr.Items = input.PageSize == 0 ? items : items.Skip(sr.PageSize * (sr.Page - 1)).Take(input.PageSize);
            return sr;
        }
    }
}
