/*
 * Reads and deletes the Kontokorrent rows attached to Entsorger, scoped to one Mandant and read
 * without shared locks. Reads return plain rows with Parent unset; EntsorgerData.LoadDetails uses
 * the per-Entsorger read and links the rows to their Entsorger. Delete removes one row identified
 * by Mandant, Entsorger and Kto together.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Datenzugriffe auf Entsorger-Kontokorrente.
    /// </summary>
    public static class EntsorgerKtoData
    {
        public const string TableEntsorgerKto = "abaVerpackVerordnungEntsorgerKto";

        /// <summary>
        /// Three-part key used by Delete; all three parameters have to be supplied.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and Entsorger = @Entsorger and Kto = @Kto";

        /// <summary>
        /// Returns every Kontokorrent row of the Mandant across all Entsorger.
        /// </summary>
        public static IEnumerable<EntsorgerKtoItem> Get(Mandant mandant)
        {
            string sql = $"select * " +
                         $"from {TableEntsorgerKto} with (readuncommitted) " +
                         $"where Mandant = @Mandant";

            var items = GenericDeviceDapper.Query<EntsorgerKtoItem>(mandant.MainDevice,
                                                                    sql,
                                                                    new { Mandant = mandant.Id });
            return items;
        }

        /// <summary>
        /// Returns the rows of one Entsorger; an unknown Entsorger gives an empty result rather
        /// than null.
        /// </summary>
        public static IEnumerable<EntsorgerKtoItem> Get(Mandant mandant, string entsorger)
        {
            string sql = $"select * " +
                         $"from {TableEntsorgerKto} with (readuncommitted) " +
                         $"where Mandant = @Mandant and Entsorger = @entsorger";

            var items = GenericDeviceDapper.Query<EntsorgerKtoItem>(mandant.MainDevice,
                                                                    sql,
                                                                    new { Mandant = mandant.Id,
                                                                          entsorger = entsorger });
            return items;
        }

        public static void Delete(Mandant mandant, string entsorger, string kto)
        {
            string sql = $"delete from {TableEntsorgerKto} " +
                         $"where {_clause}";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id,
                                                                       Entsorger = entsorger,
                                                                       Kto = kto });
        }
    }
}
