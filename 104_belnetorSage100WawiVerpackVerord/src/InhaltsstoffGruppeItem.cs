/*
 * Reads and deletes the ingredient groups of a client and returns them as InhaltsstoffGruppeItem
 * rows. Reads use a readuncommitted hint and by default keep only active groups, where Aktiv is
 * stored as -1. Passing aktiv false drops that filter, so inactive groups are returned as well.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public static class InhaltsstoffGruppeData
    {
        public const string Table = "abaVerpackVerordnungInhaltsstoffeGruppen";

        private const string _clause = "Mandant = @Mandant and Gruppe = @Gruppe";

        #region Get
        /// <summary>
        /// aktiv defaults to true, so a plain call never returns inactive groups, and rows with a
        /// null Aktiv are left out in that case too.
        /// </summary>
        public static IEnumerable<InhaltsstoffGruppeItem> Get(Mandant mandant, bool aktiv = true)
        {
            var sql = $"select * from {Table} with (readuncommitted) where Mandant = @Mandant";

            if (aktiv)
                sql += " and Aktiv = -1";

            return GenericDeviceDapper.Query<InhaltsstoffGruppeItem>(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
            });
        }
        #endregion

        #region Get
        /// <summary>
        /// The same active filter applies when one group is looked up by its key, so an inactive
        /// group yields an empty result unless aktiv is false.
        /// </summary>
        public static IEnumerable<InhaltsstoffGruppeItem> Get(Mandant mandant, string gruppe, bool aktiv = true)
        {
            var sql = $"select * from {Table} with (readuncommitted) where Mandant = @Mandant and Gruppe = @Gruppe";

            if (aktiv)
                sql += " and Aktiv = -1";

            return GenericDeviceDapper.Query<InhaltsstoffGruppeItem>(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                gruppe = gruppe
            });
        }
        #endregion

        #region Delete
        /// <summary>
        /// Deletes the group row whatever its Aktiv value; rows in other tables that refer to the
        /// group are not touched here.
        /// </summary>
        public static void Delete(Mandant mandant, string gruppe)
        {
            var sql = $"delete from {Table} where Mandant = @Mandant and Gruppe = @Gruppe";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                gruppe = gruppe
            });
        }
        #endregion
    }

    public class InhaltsstoffGruppeItem
    {
        public short Mandant { get; set; }

        public string Gruppe { get; set; }

        public string Bezeichnung { get; set; }

        public string Kommentar { get; set; }

        /// <summary>
        /// Nullable, and the active filter compares it with -1, so a null here never counts as
        /// active.
        /// </summary>
        public bool? Aktiv { get; set; }

    }
}
