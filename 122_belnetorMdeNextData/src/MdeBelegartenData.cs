/*
 * Loads document types (Belegarten) for MDE clients together with their resolved properties,
 * favourites and display-group details. The overloads of Get and GetFavourites each run a first
 * query for candidate rows. The per-user paths then pass those rows through
 * GetMdeBelegartenWithDetails, which drops types excluded by the user's security rows and attaches
 * the display group and favourites. The dictionary path instead resolves properties for each row
 * through GetEigenschaften. Every query uses the caller's connection and transaction.
 */
using Dapper;
using belnetor.Extensions.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class MdeBelegartenData
    {
        enum BelegartUserSecurityLevel : short { OnlyDruck = 0, Zulassen = 1, Verboten = 2 }

        /// <summary>
        /// Picks one value per property id for the type code kennzeichen, trying four tiers in
        /// turn: a tenant row whose Bereich contains the code, a tenant row whose Bereich is
        /// exactly "*", and then the same two tiers for Mandant 0. Contains is a case-insensitive
        /// substring test, so code WE also matches Bereich "WE,WA". A property with no hit keeps
        /// its key with a null value. Bereich and kennzeichen must be non-null because ToUpper is
        /// called on them.
        /// </summary>
        private static Dictionary<int, string> GetEigenschaften(List<EigenschaftenItem> eigenschaften, string kennzeichen)
        {
            Dictionary<int, string> result = new Dictionary<int, string>();
            // Each group has a single key, so the Add calls below cannot hit a duplicate. GroupBy
            // keeps the input order inside each group, so FirstOrDefault sees rows in the caller's
            // order.
            IEnumerable<IGrouping<int, EigenschaftenItem>> query = eigenschaften.GroupBy(e => e.Eigenschaft);

            foreach (IGrouping<int, EigenschaftenItem> item in query)
            {
                // first item matches mandant, kennzeichen
                var match = item.FirstOrDefault(i => i.Mandant > 0 && i.Bereich.ToUpper().Contains(kennzeichen.ToUpper()) && !i.Bereich.ToUpper().Contains("*"));
                // then match eigenschaft from 'all'. ordering has been descending by mandant and new mdc order works
                if (match == null)
                    match = item.FirstOrDefault(i => i.Mandant > 0 && i.Bereich == "*");

                // last matching without mandant
                if (match == null)
                    match = item.FirstOrDefault(i => i.Mandant == 0 && i.Bereich.ToUpper().Contains(kennzeichen.ToUpper()) && !i.Bereich.ToUpper().Contains("*"));

                // last matching without mandant from 'all'. ordering has been descending by mandant and new mdc order works
                if (match == null)
                    match = item.FirstOrDefault(i => i.Mandant == 0 && i.Bereich == "*");



                if (match != null)
                    result.Add(match.Eigenschaft, match.Wert);
                else
                    result.Add(item.Key, null);
            }

            return result;
        }

        /// <summary>
        /// The caller's dictionary must contain Mandant. It is removed for the type query and
        /// re-added before the property query, so on a normal return the dictionary holds its
        /// original entries. No security filtering happens on this path.
        /// </summary>
        public static IEnumerable<MdeBelegartenItem> Get(IDbConnection conn, IDbTransaction trans, Dictionary<string, object> prms)
        {
            const string key = "Mandant";
            if (!prms.ContainsKey(key))
                throw new ArgumentNullException(key);

            object manId = prms[key];
            prms.Remove(key);

            var belegarten = conn.SelectByClause<MdeBelegartenItem>(prms, trans);

            const string clause = "(Mandant = @Mandant or Mandant = 0)";
            prms.Add(key, manId);
            // The rows of the given tenant and of tenant 0 are read once and shared by all types.
            // Sorting descending puts tenant rows first, for example Mandant 5 before Mandant 0.
            var props = conn.SelectByClause<EigenschaftenItem>(prms, trans, clause).OrderByDescending(a => a.Mandant).ToList();

            foreach (MdeBelegartenItem mdeBelegart in belegarten)
            {
                mdeBelegart.Eigenschaften = GetEigenschaften(props, mdeBelegart.Kennzeichen);
                var prm = new Dictionary<string, object>() { { key, manId }, { "Kennzeichen", mdeBelegart.Kennzeichen } };
                string whereClause = "Mandant = @Mandant and Kennzeichen = @Kennzeichen";
                mdeBelegart.Favoriten.AddRange(conn.SelectByClause<BelegartenUserFavoritenItem>(prm, trans, whereClause).OrderByDescending(a => a.Mandant));
            }

            return belegarten;
        }

        /// <summary>
        /// Returns the active (Aktiv = -1) types of one display group, filtered by the user's
        /// security rows for the given workstation.
        /// </summary>
        public static IEnumerable<MdeBelegartenItem> Get(IDbConnection conn, IDbTransaction trans, short manId, int anzeigegruppe, string userName, string arbeitsplatz)
        {
            var prms = new Dictionary<string, object>() { { "Aktiv", -1 }, { "AnzeigeGruppe", anzeigegruppe } };
            IEnumerable<MdeBelegartenItem> belegarten = conn.SelectByClause<MdeBelegartenItem>(prms, trans);

            return GetMdeBelegartenWithDetails(conn, trans, manId, userName, arbeitsplatz, belegarten);
        }



        /// <summary>
        /// The bit test keeps a row only when every bit of modus is set in AnzeigeModus: with modus
        /// 3, AnzeigeModus 7 passes and 5 fails. The join keeps only fields also listed in
        /// USysClassFields, and distinct drops repeated rows that the join produces.
        /// </summary>
        public static IEnumerable<MdeBelegartenUserFieldsItem> GetDefinedUserFields(IDbConnection conn, IDbTransaction trans, short manId, string kennzeichen, string className, UserFieldAnzeigeModus modus)
        {
            const string clause = @"Select distinct a.*
                                    from abaMdeBelegartenUserFields a
                                        inner join USysClassFields c on a.Class = c.Class and a.Field = c.Field
                                    where a.Aktiv = -1
                                        and a.Mandant = @Mandant
                                        and a.Kennzeichen = @Kennzeichen
                                        and a.Class = @Class
                                        and (a.AnzeigeModus & @modus) = @modus
                                    order by Sortierung";

            IEnumerable<MdeBelegartenUserFieldsItem> fields = conn.Query<MdeBelegartenUserFieldsItem>(clause, new { Mandant = manId, Kennzeichen = kennzeichen, Class = className, modus = modus }, trans);
            return fields;
        }

        /// <summary>
        /// The Where filters in GetMdeBelegartenWithDetails keep the input order, so the result
        /// stays in the user's SortierIndex order.
        /// </summary>
        public static IEnumerable<MdeBelegartenItem> GetFavourites(IDbConnection conn, IDbTransaction trans, short manId, string userName, string arbeitsplatz)
        {
            const string sql = @"select b.* from abaMdeBelegarten b 
                                        inner join abaMdeBelegartenUserFavoriten bf on b.Kennzeichen = bf.Kennzeichen
                                where b.Aktiv = -1
                                    and bf.UserName = @userName 
                                    and bf.Mandant = @Mandant
                                    and bf.Typ = @Typ
                                order by bf.SortierIndex";

            IEnumerable<MdeBelegartenItem> belegarten = conn.Query<MdeBelegartenItem>(sql, new { userName, Mandant = manId, Typ = FavoritTyp.Belegart }, trans);

            return GetMdeBelegartenWithDetails(conn, trans, manId, userName, arbeitsplatz, belegarten);
        }

        /// <summary>
        /// Security rows count when they are active for this tenant and user and their Arbeitsplatz
        /// is '&lt;alle&gt;' or the given workstation. A null workstation is bound as an empty
        /// string. If any row is Zulassen, the rows act as an allow list; otherwise Verboten rows
        /// act as a deny list. For example, rows A Verboten and B Zulassen leave only B, while a
        /// single row A Verboten leaves every type except A.
        /// </summary>
        private static IEnumerable<MdeBelegartenItem> GetMdeBelegartenWithDetails(IDbConnection conn, IDbTransaction trans, short manId, string userName, string arbeitsplatz, IEnumerable<MdeBelegartenItem> belegarten)
        {
            var prms = new Dictionary<string, object>() { { "Mandant", manId }, { "UserName", userName }, { "Arbeitsplatz", arbeitsplatz ?? string.Empty } };
            IEnumerable<MdeBelegartenUserItem> user = conn.SelectByClause<MdeBelegartenUserItem>(prms, trans, "Mandant = @Mandant and UserName = @UserName and Aktiv = -1 and Arbeitsplatz in ('<alle>', @Arbeitsplatz)");

            List<MdeBelegartenItem> filteredBelegarten = new List<MdeBelegartenItem>();

            // This check runs over all of the user's rows, not per type, so a single Zulassen row
            // switches every type to allow-list mode. OnlyDruck rows take part in neither filter.
            bool anyZulassen = user.Any(u => u.SecurityLevel == (short)BelegartUserSecurityLevel.Zulassen);
            if (!anyZulassen)
                filteredBelegarten.AddRange(belegarten.Where(b => !user.Any(u => u.Kennzeichen == b.Kennzeichen && u.SecurityLevel == (short)BelegartUserSecurityLevel.Verboten)));
            else
                filteredBelegarten.AddRange(belegarten.Where(b => user.Any(u => u.Kennzeichen == b.Kennzeichen && u.SecurityLevel == (short)BelegartUserSecurityLevel.Zulassen)));

            foreach (MdeBelegartenItem mdeBelegart in filteredBelegarten)
            {
                // A null AnzeigeGruppe is looked up as group 0.
                mdeBelegart.AnzeigeGruppeItem = MdeBelegartenAnzeigeGruppeData.Get(conn, trans, manId, mdeBelegart.AnzeigeGruppe.GetValueOrDefault());

                var prm = new Dictionary<string, object>() { { "Mandant", manId }, { "Kennzeichen", mdeBelegart.Kennzeichen } };
                string whereClause = "Mandant = @Mandant and Kennzeichen = @Kennzeichen";
                // Favourites of all users for this type and tenant are attached, ordered by
                // UserName descending.
                mdeBelegart.Favoriten.AddRange(conn.SelectByClause<BelegartenUserFavoritenItem>(prm, trans, whereClause).OrderByDescending(a => a.UserName));
            }

            return filteredBelegarten;
        }

    }
}
