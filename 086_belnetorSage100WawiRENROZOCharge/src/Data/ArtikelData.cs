using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using belnetor.Sage100.Integration.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    /// <summary>
    /// Read-only lookups on the article master, always scoped to the client of the given Mandant.
    /// </summary>
    public static class ArtikelData
    {
        public static string GetArtikelMatchcode(Mandant man, string artikelnummer)
        {
            // The read-uncommitted hint avoids blocking on open transactions but can return rows
            // that are later rolled back.
            var sql = @"SELECT Matchcode FROM ELBELORArtikel WITH (readuncommitted) 
            WHERE Mandant=@Mandant AND Artikelnummer=@Artikelnummer";
            var p = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer
            };
            // Returns null when no article matches the number within this client.
            return man.MainDevice.ExecuteScalar<string>(sql, p);
        }

        /// <summary>
        /// Returns the direct parts of the list first, in Sortierung order, then parts of nested
        /// lists appended behind them without duplicates.
        /// </summary>
        public static IEnumerable<string> GetArtikelStueckliste(Mandant man, string artikelnummer, int auspraegungId, bool deep)
        {
            var sql = @"SELECT Element 
            FROM ELBELORArtikelStueckliste WITH (ReadUncommitted) 
            WHERE Mandant = @Mandant AND Stueckliste = @Stueckliste AND AuspraegungID = @AuspraegungID ORDER BY Sortierung";
            var p = new
            {
                Mandant = man.Id,
                Stueckliste = artikelnummer,
                AuspraegungID = auspraegungId
            };
            var stueckliste = man.MainDevice.QueryString(sql, p).ToList();

            // Enthält die Stückliste eine weitere Stückliste?
            for (int index = stueckliste.Count - 1; index >= 0; index--)
            {
                // Nested lists are always read with AuspraegungID 0, and the deep flag is passed
                // on but never checked, so recursion always happens; an article that contains
                // itself, directly or indirectly, never stops.
                var liste = GetArtikelStueckliste(man, stueckliste[index], 0, deep).ToList();
                liste.ForEach(s => {
                    // Contains on a list makes this quadratic in the number of parts, which is
                    // fine only for small lists.
                    if (!stueckliste.Contains(s))
                        stueckliste.Add(s);
                });
            }

            return stueckliste;
        }
    }
}
