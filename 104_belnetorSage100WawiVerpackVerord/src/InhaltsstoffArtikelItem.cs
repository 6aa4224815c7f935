/*
 * Maps rows of the article ingredient table to InhaltsstoffArtikelItem and offers static reads and
 * one delete against the client's main device. Every read filters by the client ID and uses a
 * readuncommitted hint, so it does not wait on writers and may see uncommitted rows. The overloads
 * narrow the result step by step: by ingredient, by article and variant, by the inheritance flag
 * and finally by validity dates. Delete clears all rows of one article variant.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// One ingredient assignment of an article variant; the validity dates and the gram quantity
    /// are nullable and may come back as null.
    /// </summary>
    public class InhaltsstoffArtikelItem
    {
        public int ID { get; set; }

        public short Mandant { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }

        public string Inhaltsstoff { get; set; }

        public DateTime? GueltigVon { get; set; }

        public DateTime? GueltigBis { get; set; }

        public decimal? MengeInGramm { get; set; }

        /// <summary>
        /// The table holds -1 for true, and the reads treat a null column as not inherited.
        /// </summary>
        public bool Vererbung { get; set; }
    }

    public static class InhaltsstoffArtikelData
    {
        public const string Table = "abaVerpackVerordnungInhaltsstoffeArtikel";

        private const string _clause = "Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID";

        #region Get
        public static IEnumerable<InhaltsstoffArtikelItem> Get(Mandant mandant)
        {
            var sql = $"select * from {Table} with (readuncommitted) where Mandant = @Mandant";

            return GenericDeviceDapper.Query<InhaltsstoffArtikelItem>(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
            });
        }
        #endregion

        #region Get
        public static IEnumerable<InhaltsstoffArtikelItem> Get(Mandant mandant, string inhaltsstoff)
        {
            var sql = $"select * from {Table} with (readuncommitted) where Mandant = @Mandant and Inhaltsstoff = @inhaltsstoff";

            return GenericDeviceDapper.Query<InhaltsstoffArtikelItem>(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                inhaltsstoff = inhaltsstoff,
            });
        }
        #endregion

        #region Get
        /// <summary>
        /// With vererbteStoffe set, only rows whose Vererbung column is -1 are returned, and a null
        /// column counts as 0 and is left out. With it false, inherited and own rows both come
        /// back.
        /// </summary>
        public static IEnumerable<InhaltsstoffArtikelItem> Get(Mandant mandant, string artikelnummer, int auspraegungId, bool vererbteStoffe)
        {
            var sql = $"select * from {Table} with (readuncommitted) where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID " + (vererbteStoffe ? " and isnull(Vererbung, 0) = -1" : "");

            return GenericDeviceDapper.Query<InhaltsstoffArtikelItem>(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                artikelnummer = artikelnummer,
                auspraegungId = auspraegungId,
            });
        }
        #endregion

        #region Get
        public static IEnumerable<InhaltsstoffArtikelItem> Get(Mandant mandant, string artikelnummer, int auspraegungId, bool vererbteStoffe, DateTime gueltigVon, DateTime gueltigBis)
        {
            var sql = $"select * from {Table} with (readuncommitted) where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID " + 
                (vererbteStoffe ? " and isnull(Vererbung, 0) = -1" : "");
            // Each date bound is added only when IsValidDate accepts it, so a caller can leave
            // either side open. A null column is replaced by the parameter itself, which lets
            // open-ended rows pass. Style 104 (dd.mm.yyyy) drops the time of day, so a row valid
            // from 10:00 on a given day still matches a gueltigVon of midnight on that day.
            if (DateTimeHelper.IsValidDate(gueltigVon.Date))
                sql += " and convert(datetime, convert(varchar(10), isnull(GueltigVon, @gueltigVon), 104), 104) <= @gueltigVon";
            if (DateTimeHelper.IsValidDate(gueltigBis.Date))
                sql += " and convert(datetime, convert(varchar(10), isnull(GueltigBis, @gueltigBis), 104), 104) >= @gueltigBis";

            return GenericDeviceDapper.Query<InhaltsstoffArtikelItem>(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                artikelnummer = artikelnummer,
                auspraegungId = auspraegungId,
                gueltigVon = gueltigVon,
                gueltigBis = gueltigBis.Date,
            });
        }
        #endregion

        #region Delete
        /// <summary>
        /// Removes every ingredient row of the article variant within the client, inherited or not
        /// and whatever its validity.
        /// </summary>
        public static void Delete(Mandant mandant, string artikelnummer, int auspraegungId)
        {
            var sql = $"delete from {Table} where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                artikelnummer = artikelnummer,
                auspraegungId = auspraegungId,
            });
        }
        #endregion
    }
}
