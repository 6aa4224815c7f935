/*
 * Reads and deletes the Land assignments of Inhaltsstoffe for one Mandant, read without shared
 * locks. Besides the all-rows read, there are reads by Inhaltsstoff, by Land, and by Land limited
 * to rows whose validity range covers a given period. The period read adds a date condition only
 * for each bound that DateTimeHelper.IsValidDate accepts. Delete removes every row of one Land,
 * not a single Inhaltsstoff.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Datenzugriffe auf Inhaltsstoffländer.
    /// </summary>
    public static class InhaltsstoffLandData
    {
        public const string Table = "abaVerpackVerordnungInhaltsstoffeLaender";

        /// <summary>
        /// Filter on Mandant and Land, shared by GetInhaltsstoffe and Delete; it can match many
        /// rows, one per Inhaltsstoff of that Land.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and Land = @Land";

        public static IEnumerable<InhaltsstoffLandItem> Get(Mandant mandant)
        {
            string sql = $"select * " +
                         $"from {Table} with (readuncommitted) " +
                         $"where Mandant = @Mandant";

            var items = GenericDeviceDapper.Query<InhaltsstoffLandItem>(mandant.MainDevice,
                                                                        sql,
                                                                        new { Mandant = mandant.Id });

            return items;
        }

        public static IEnumerable<InhaltsstoffLandItem> Get(Mandant mandant, string inhaltsstoff)
        {
            string sql = $"select * " +
                         $"from {Table} with (readuncommitted) " +
                         $"where Mandant = @Mandant and Inhaltsstoff = @inhaltsstoff";

            var items = GenericDeviceDapper.Query<InhaltsstoffLandItem>(mandant.MainDevice,
                                                                        sql,
                                                                        new { Mandant = mandant.Id,
                                                                              inhaltsstoff = inhaltsstoff });
            return items;
        }

        /// <summary>
        /// A bound that IsValidDate rejects adds no condition, so that side of the range stays
        /// open; with both bounds rejected, the result equals all rows of the Land.
        /// </summary>
        public static IEnumerable<InhaltsstoffLandItem> Get(Mandant mandant, string land, DateTime gueltigVon, DateTime gueltigBis)
        {
            string sql = $"select * " +
                         $"from {Table} with (readuncommitted) " +
                         $"where Mandant = @Mandant and Land = @Land";

            // Style 104 turns the stored GueltigVon into day, month and year text and back, which
            // cuts off its time. A null GueltigVon is replaced by the parameter itself, so the
            // comparison holds and an open start always matches. The parameter keeps its time, so
            // a row starting at 00:00 matches a gueltigVon of 09:00 on the same day.
            if (DateTimeHelper.IsValidDate(gueltigVon.Date))
                sql += " and convert(datetime, convert(varchar(10), isnull(GueltigVon, @gueltigVon), 104), 104) <= @gueltigVon";
            // Here both sides are cut to the day, so a row ending at 08:00 still matches a
            // gueltigBis of 17:00 on the same day. A null GueltigBis again falls back to the
            // parameter and always matches.
            if (DateTimeHelper.IsValidDate(gueltigBis.Date))
                sql += " and convert(datetime, convert(varchar(10), isnull(GueltigBis, @gueltigBis), 104), 104) >= convert(datetime, convert(varchar(10), @gueltigBis, 104), 104)";
            var items = GenericDeviceDapper.Query<InhaltsstoffLandItem>(mandant.MainDevice,
                                                                        sql,
                                                                        new { Mandant = mandant.Id,
                                                                              land = land,
                                                                              gueltigVon = gueltigVon,
                                                                              gueltigBis = gueltigBis});
            return items;
        }

        /// <summary>
        /// Returns all Inhaltsstoffe assigned to one Land.
        /// </summary>
        public static IEnumerable<InhaltsstoffLandItem> GetInhaltsstoffe(Mandant mandant, string land)
        {
            string sql = $"select * " +
                         $"from {Table} with (readuncommitted) " +
                         $"where {_clause}";
            var items = GenericDeviceDapper.Query<InhaltsstoffLandItem>(mandant.MainDevice,
                                                                        sql,
                                                                        new { Mandant = mandant.Id,
                                                                              land = land});
            return items;
        }
        
        public static void Delete(Mandant mandant, string land)
        {
            string sql = $"delete from {Table} " +
                         $"where {_clause}";

            GenericDeviceDapper.Execute(mandant.MainDevice,
                                            sql,
                                            new { Mandant = mandant.Id,
                                                  land = land});
        }
    }
}
