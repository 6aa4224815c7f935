/*
 * Manages the recalculation queue table. Callers add one row per period, article, variant and
 * charge, a processor reads the unfinished rows, and RefreshRecalcStatus writes back the outcome.
 * In this code VerarbeitetStatus means null or 0 for pending, 1 for done and 2 for done with an
 * error text. Finished rows older than two months can be purged, and the Delete overloads clear
 * rows by ID, by filter or by exact key so that repeated inserts replace rows instead of adding
 * more.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public static class VerpackVerordnungRecalcData
    {
        public const string Table = "abaVerpackVerordnungRecalc";
        private const string _clause = "ID = @ID";
        private const string IgnoreProperties = "ID";

        #region GetUnverarbeitet
        /// <summary>
        /// Returns pending and failed rows (status not 1), so a failed row is picked up again on
        /// the next run. The left join adds the charge's creation date, cut to midnight through
        /// style 104. Rows without a charge, or whose charge has no stored date, get today's date
        /// instead. Sorting by article, variant, period and ID keeps each article's rows together
        /// in the order they were queued.
        /// </summary>
        public static IEnumerable<VerpackVerordnungRecalcItem> GetUnverarbeitet(Mandant mandant)
        {
            var sql = $@"select vp.*, convert(datetime, convert(varchar(10), isnull(c.USER_ErstelltDatum, GETDATE()), 104), 104) AS ChargeErstellungsdatum from {Table} vp with (readuncommitted) 
left join ELBELORChargen c with (readuncommitted) on c.Mandant = vp.Mandant and c.Artikel = vp.Artikelnummer and c.AuspraegungID = vp.AuspraegungID and c.Charge = vp.Charge
where vp.Mandant = @Mandant
and isnull(vp.VerarbeitetStatus, 0) != 1
order by vp.Artikelnummer, vp.AuspraegungID, vp.Periode, vp.ID";

            return GenericDeviceDapper.Query<VerpackVerordnungRecalcItem>(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
            });
        }
        #endregion

        #region DeleteVerarbeitet
        public static void DeleteVerarbeitet(Mandant mandant)
        {
            // Deletes only successful rows older than two months; failed rows stay in the table.
            var sql = $"delete from {Table} where Mandant = @Mandant and isnull(VerarbeitetStatus, 0) = 1 and ErstelltAm <= DateAdd(MONTH, -2, GetDate())";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
            });
        }
        #endregion

        #region Delete
        public static void Delete(Mandant mandant, int id)
        {
            // Matches on ID alone, and the mandant argument only supplies the device.
            var sql = $"delete from {Table} where ID = @ID";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
            {
                ID = id,
            });
        }
        #endregion

        #region Delete
        public static void Delete(Mandant mandant, int[] periode, string artikelnummer, int auspraegungId, short erfassungsart)
        {
            // An empty periode array means all periods. An empty artikelnummer means all articles,
            // and auspraegungId is then ignored. Dapper expands the array into the list of the in
            // clause.
            string sql = $"delete from {Table} where Mandant = @Mandant and Erfassungsart = @erfassungsart";
            if (periode.Length > 0)
                sql += " and Periode in @periode";
            if (!string.IsNullOrEmpty(artikelnummer))
                sql += " and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungID";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                erfassungsart = erfassungsart,
                periode = periode,
                artikelnummer = artikelnummer,
                auspraegungID = auspraegungId,
            });
        }
        #endregion

        #region Delete
        public static void Delete(Mandant mandant, int periode, string artikelnummer, int auspraegungId, string charge, short erfassungsart)
        {
            // Charge goes through isnull on both sides, so a null charge and an empty charge count
            // as the same key.
            string sql = $"delete from {Table} where Mandant = @Mandant and Erfassungsart = @erfassungsart and Periode = @periode and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungID and isnull(Charge, '') = isnull(@charge, '')";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                erfassungsart = erfassungsart,
                periode = periode,
                artikelnummer = artikelnummer,
                auspraegungID = auspraegungId,
                charge = charge,
            });
        }
        #endregion

        #region AddRecalcItem
        /// <summary>
        /// With deleteBeforeInsert, the exact queue key is cleared first, so a repeated add for the
        /// same key replaces the old row. The insert skips ID, and SCOPE_IDENTITY returns the new
        /// identity, which is written back to item.ID.
        /// </summary>
        public static void AddRecalcItem(Mandant mandant, VerpackVerordnungRecalcItemShort item, bool deleteBeforeInsert)
        {
            if (deleteBeforeInsert)
                Delete(mandant, item.Periode, item.Artikelnummer, item.AuspraegungID, item.Charge, item.Erfassungsart);

            var sql = SqlBuilder.GetSqlInsertString<VerpackVerordnungRecalcItemShort>(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), Table, null, IgnoreProperties, true);
            sql += $"; select SCOPE_IDENTITY();";
            item.ID = GenericDeviceDapper.ExecuteScalar<int>(mandant.MainDevice, sql, item);
        }
        #endregion

        #region RefreshRecalcStatus
        public static void RefreshRecalcStatus(Mandant mandant, VerpackVerordnungRecalcItem item)
        {
            // A blank or whitespace Fehlertext marks the row as done (1). Any other text marks it
            // as failed (2), and GetUnverarbeitet returns failed rows again.
            item.VerarbeitetStatus = string.IsNullOrWhiteSpace(item.Fehlertext) ? (short)1 : (short)2;
            var sql = $"update {Table} set VerarbeitetStatus = @VerarbeitetStatus, Fehlertext = @Fehlertext, Warnung = @Warnung, HistorieID = @HistorieID where Mandant = @Mandant and ID = @ID";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                item.ID,
                item.VerarbeitetStatus,
                item.Fehlertext,
                item.Warnung,
                item.HistorieID
            });
        }
        #endregion
    }

    /// <summary>
    /// Queue row as written by AddRecalcItem; ID is left out of the insert and filled in
    /// afterwards.
    /// </summary>
    public class VerpackVerordnungRecalcItemShort
    {
        public int ID { get; set; }

        public short Mandant { get; set; }

        public short Erfassungsart { get; set; }

        public int Periode { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }

        public string Charge { get; set; }

        public DateTime? ErstelltAm { get; set; }

        public short VerarbeitetStatus { get; set; }

        public string Fehlertext { get; set; }

        public string Warnung { get; set; }

        public int HistorieID { get; set; }
    }

    /// <summary>
    /// Queue row as read for processing. ChargeErstellungsdatum is the column computed in
    /// GetUnverarbeitet, and the manager also gets this type back from
    /// RessourcenHelper.GetDataBelege.
    /// </summary>
    public class VerpackVerordnungRecalcItem : VerpackVerordnungRecalcItemShort
    {
        public string Kto { get; set; }

        public string A0Land { get; set; }

        public string A1Land { get; set; }

        public string Entsorger { get; set; }

        public DateTime Liefertermin { get; set; }

        public DateTime ChargeErstellungsdatum { get; set; }

        public decimal Menge { get; set; }

        public decimal GesamtpreisInternEW { get; set; }
    }
}
