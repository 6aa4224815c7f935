/*
 * Reads and deletes the Inhaltsstoff rows attached to Entsorger, scoped to one Mandant and read
 * without shared locks. Both reads return the rows as stored, with Parent left unset;
 * EntsorgerData.LoadDetails calls the per-Entsorger read and links the results itself. Delete
 * removes one row identified by Mandant, Entsorger and Inhaltsstoff together.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Datenzugriffe auf Entsorger-Inhaltsstoffe.
    /// </summary>
    public static class EntsorgerInhaltsstoffData
    {
        public const string TableEntsorgerInhaltsstoffe = "abaVerpackVerordnungEntsorgerInhaltsstoffe";

        /// <summary>
        /// Three-part key used by Delete; all three parameters have to be supplied.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and Entsorger = @Entsorger and Inhaltsstoff = @Inhaltsstoff";

        /// <summary>
        /// Returns every Inhaltsstoff row of the Mandant, regardless of Entsorger.
        /// </summary>
        public static IEnumerable<EntsorgerInhaltsstoffItem> Get(Mandant mandant)
        {
            string sql = $"select * " +
                         $"from {TableEntsorgerInhaltsstoffe} with (readuncommitted) " +
                         $"where Mandant = @Mandant";

            var items = GenericDeviceDapper.Query<EntsorgerInhaltsstoffItem>(mandant.MainDevice,
                                                                             sql,
                                                                             new { Mandant = mandant.Id });
            return items;
        }

        /// <summary>
        /// Returns the rows of one Entsorger; an unknown Entsorger gives an empty result rather
        /// than null.
        /// </summary>
        public static IEnumerable<EntsorgerInhaltsstoffItem> Get(Mandant mandant, string entsorger)
        {
            string sql = $"select * " +
                         $"from {TableEntsorgerInhaltsstoffe} with (readuncommitted) " +
                         $"where Mandant = @Mandant and Entsorger = @entsorger";

            var items = GenericDeviceDapper.Query<EntsorgerInhaltsstoffItem>(mandant.MainDevice,
                                                                             sql,
                                                                             new { Mandant = mandant.Id,
                                                                                   entsorger = entsorger });
            return items;
        }

        public static void Delete(Mandant mandant, string entsorger,  string inhaltsstoff)
        {
            string sql = $"delete from {TableEntsorgerInhaltsstoffe} " +
                         $"where {_clause}";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id,
                                                                       Entsorger = entsorger,
                                                                       Inhaltsstoff = inhaltsstoff });
        }
    }
}
