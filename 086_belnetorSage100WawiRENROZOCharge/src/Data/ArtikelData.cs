/*
 * Reads article master data for one client: the Matchcode of an article and the element list
 * stored for it in ELBELORArtikelStueckliste. The public list method starts a recursive walk with
 * an empty path set, and the private overload reads one level of elements. When deep is set, it
 * expands each element and appends the nested results that are not yet in the list. The path set
 * is shared by all recursive calls and holds only the articles on the branch being walked, so a
 * cycle stops instead of recursing forever.
 */
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using belnetor.Sage100.Integration.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    public static class ArtikelData
    {
        /// <summary>
        /// Looks up the Matchcode column by client id and article number; the readuncommitted hint
        /// lets the read see uncommitted changes of other transactions.
        /// </summary>
        public static string GetArtikelMatchcode(Mandant man, string artikelnummer)
        {
            var sql = @"SELECT Matchcode FROM ELBELORArtikel WITH (readuncommitted) 
            WHERE Mandant=@Mandant AND Artikelnummer=@Artikelnummer";
            var p = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer
            };
            return man.MainDevice.ExecuteScalar<string>(sql, p);
        }

        public static IEnumerable<string> GetArtikelStueckliste(Mandant man, string artikelnummer, int auspraegungId, bool deep)
        {
            // A fresh empty set is passed, so no article counts as visited when a walk starts.
            return GetArtikelStueckliste(man, artikelnummer, auspraegungId, deep, new HashSet<string>());
        }

        private static IEnumerable<string> GetArtikelStueckliste(Mandant man, string artikelnummer, int auspraegungId, bool deep, HashSet<string> pfad)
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
            // The article is added before its elements are expanded, so an element that lists it
            // again is skipped; removing it afterwards lets it be expanded again on another
            // branch.
            pfad.Add(artikelnummer);

            // Enthält die Stückliste eine weitere Stückliste?
            for (int index = stueckliste.Count - 1; index >= 0; index--)
            {
                // Nested lists are always read with AuspraegungID 0; recursion happens only when
                // deep is set, and an article already on the current path is not expanded again.
                if (!deep || pfad.Contains(stueckliste[index]))
                    continue;
                var liste = GetArtikelStueckliste(man, stueckliste[index], 0, deep, pfad).ToList();
                liste.ForEach(s => {
                    // List.Contains is a linear search, so duplicates are dropped at the cost of
                    // one scan per nested entry.
                    if (!stueckliste.Contains(s))
                        stueckliste.Add(s);
                });
            }

            pfad.Remove(artikelnummer);
            return stueckliste;
        }
    }
}
