/*
 * Tracks, per Beleg, whether export, print and e-mail are done, in rows of
 * abaErwDrucksteuerungBelege. ErwDruckBelege maps one row and also carries objects that callers
 * attach while handling it. ErwDruckBelegeData reads pending rows in batches with one query per
 * step, looks rows up by Beleg or by ID, and writes them back. Insert stores the new identity in
 * ID, which Update then uses to find the row.
 */
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Print;
using Renlarex.Core.MultiUser;
using Renlarex.Shared.RealTimeData.Common;
using System.Linq;

namespace belnetor.Sage100.Wawi.ErwDruck
{
    public class ErwDruckBelege
    {
        public int ID { get; set; }
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public Erfassungsart Erfassungsart { get; set; }
        public int? GrundlagenId { get; set; }
        public DateTime? Datum { get; set; }
        public string Benutzer { get; set; }
        /// <summary>
        /// Null and 0 both mean not yet exported: GetExportBelege and Get compare
        /// isnull(IstExportiert, 0) with 0.
        /// </summary>
        public short? IstExportiert { get; set; }
        public DateTime? ExportiertAm { get; set; }
        /// <summary>
        /// Null and 0 both mean not yet printed, for GetDruckBelege and Get alike.
        /// </summary>
        public short? IstGedruckt { get; set; }
        public DateTime? GedrucktAm { get; set; }
        /// <summary>
        /// The batch reads sort ascending on this text, and SQL Server puts nulls first, so rows
        /// without an error text are fetched before rows that have one.
        /// </summary>
        public string FehlerText { get; set; }
        public string WarnungText { get; set; }
        /// <summary>
        /// Null and 0 both mean no e-mail sent yet, as GetEmailBelege reads it.
        /// </summary>
        public short? IstEmailVersendet { get; set; }
        public DateTime? EmailVersendetAm { get; set; }
        /// <summary>
        /// Only its date part counts: a batch read picks a row when this date equals the
        /// StatusDatum date of the source Beleg, or when it is null.
        /// </summary>
        public DateTime? BelegStatusDatum { get; set; }

        [SqlIgnoreProperty]
        public Semaphore Semaphore { get; set; }

        [SqlIgnoreProperty]
        public DruckProcess DruckProzess { get; set; }

        [SqlIgnoreProperty]
        public ErwDruckDataConfig ErwDruckDataConfig { get; set; }

        [SqlIgnoreProperty]
        public NamedParameters NamedParameters { get; set; }
        [SqlIgnoreProperty]
        public string DateinameFormatted { get; set; }
        [SqlIgnoreProperty]
        public string FullDateinameFormatted { get; set; }

        [SqlIgnoreProperty]
        public List<ErwDruckBelegeDocument> Dokumente { get; set; }
    }

    public static class ErwDruckBelegeData
    {
        private const string ReadonlyProperties = "ID, Timestamp";
        /// <summary>
        /// Built once from a blank instance when the class is first used, with ID and Timestamp
        /// passed as read-only. The appended SELECT SCOPE_IDENTITY() makes the batch return the
        /// identity this insert created.
        /// </summary>
        private static readonly string InsertStatement =
            SqlBuilder.GetSqlInsertString(new ErwDruckBelege(), "abaErwDrucksteuerungBelege", null, ReadonlyProperties, false) + "; SELECT SCOPE_IDENTITY();";
        /// <summary>
        /// Updates the row whose ID equals item.ID, so the item must come from Insert or from a
        /// Get.
        /// </summary>
        private static readonly string UpdateStatement =
            SqlBuilder.GetSqlUpdateString(new ErwDruckBelege(), "abaErwDrucksteuerungBelege", "ID = @ID", ReadonlyProperties, false);

        /// <summary>
        /// Returns up to 20 unexported rows of this Mandant whose BelegStatusDatum is null or falls
        /// on the same day as the source Beleg's StatusDatum. Style 104 turns both into dd.mm.yyyy
        /// text and back, dropping the time, so 14:30 and 09:00 on one day match. Erfassungsart
        /// 4100 reads StatusDatum from KHKEKBelege, any other value from KHKVKBelege. When there is
        /// no source Beleg the subquery gives null, so only a null BelegStatusDatum qualifies.
        /// </summary>
        public static IEnumerable<ErwDruckBelege> GetExportBelege(Mandant mandant)
        {
            var sql = "select top 20 * from abaErwDrucksteuerungBelege with (nolock) where Mandant = @Mandant and isnull(IstExportiert, 0) = 0 " +
                      " and (CONVERT(datetime, CONVERT(varchar(10), BelegStatusDatum, 104), 104) = " +
                      "         case when Erfassungsart = 4100 " +
                      "         then (select CONVERT(datetime, CONVERT(varchar(10), StatusDatum, 104), 104) from KHKEKBelege where KHKEKBelege.Mandant = abaErwDrucksteuerungBelege.Mandant and KHKEKBelege.BelID = abaErwDrucksteuerungBelege.BelID) " +
                      "         else (select CONVERT(datetime, CONVERT(varchar(10), StatusDatum, 104), 104) from KHKVKBelege where KHKVKBelege.Mandant = abaErwDrucksteuerungBelege.Mandant and KHKVKBelege.BelID = abaErwDrucksteuerungBelege.BelID) " +
                      " end " +
                      "OR BelegStatusDatum is null) " +
                      "order by FehlerText asc";
            return mandant.MainDevice.Query<ErwDruckBelege>(sql, new { Mandant = mandant.Id }, true);
        }

        /// <summary>
        /// Same selection as GetExportBelege, but on the printed flag.
        /// </summary>
        public static IEnumerable<ErwDruckBelege> GetDruckBelege(Mandant mandant)
        {
            var sql = "select top 20 * from abaErwDrucksteuerungBelege with (nolock) where Mandant = @Mandant and isnull(IstGedruckt, 0) = 0 " +
                      " and (CONVERT(datetime, CONVERT(varchar(10), BelegStatusDatum, 104), 104) = " +
                      "         case when Erfassungsart = 4100 " +
                      "         then (select CONVERT(datetime, CONVERT(varchar(10), StatusDatum, 104), 104) from KHKEKBelege where KHKEKBelege.Mandant = abaErwDrucksteuerungBelege.Mandant and KHKEKBelege.BelID = abaErwDrucksteuerungBelege.BelID) " +
                      "         else (select CONVERT(datetime, CONVERT(varchar(10), StatusDatum, 104), 104) from KHKVKBelege where KHKVKBelege.Mandant = abaErwDrucksteuerungBelege.Mandant and KHKVKBelege.BelID = abaErwDrucksteuerungBelege.BelID) " +
                      " end " +
                      "OR BelegStatusDatum is null) " +
                      "order by FehlerText asc";
            return mandant.MainDevice.Query<ErwDruckBelege>(sql, new { Mandant = mandant.Id }, true);
        }

        /// <summary>
        /// Same selection as GetExportBelege, but on the e-mail flag.
        /// </summary>
        public static IEnumerable<ErwDruckBelege> GetEmailBelege(Mandant mandant)
        {
            var sql = "select top 20 * from abaErwDrucksteuerungBelege with (nolock) where Mandant = @Mandant and isnull(IstEmailVersendet, 0) = 0 " +
                      " and (CONVERT(datetime, CONVERT(varchar(10), BelegStatusDatum, 104), 104) = " +
                      "         case when Erfassungsart = 4100 " +
                      "         then (select CONVERT(datetime, CONVERT(varchar(10), StatusDatum, 104), 104) from KHKEKBelege where KHKEKBelege.Mandant = abaErwDrucksteuerungBelege.Mandant and KHKEKBelege.BelID = abaErwDrucksteuerungBelege.BelID) " +
                      "         else (select CONVERT(datetime, CONVERT(varchar(10), StatusDatum, 104), 104) from KHKVKBelege where KHKVKBelege.Mandant = abaErwDrucksteuerungBelege.Mandant and KHKVKBelege.BelID = abaErwDrucksteuerungBelege.BelID) " +
                      " end " +
                      "OR BelegStatusDatum is null) " +
                      "order by FehlerText asc";
            return mandant.MainDevice.Query<ErwDruckBelege>(sql, new { Mandant = mandant.Id }, true);
        }

        /// <summary>
        /// Finds a row for this Beleg and rule that is still unprinted or unexported.
        /// QueryFirstOrDefault keeps only the first of up to 20 rows, and with no order, which of
        /// several matches is kept is not fixed.
        /// </summary>
        public static ErwDruckBelege Get(Mandant mandant, int belId, Erfassungsart erfassungsart, int grundlagenId)
        {
           var sql = "select top 20 * from abaErwDrucksteuerungBelege with (nolock) where Mandant = @Mandant and BelID = @belId and Erfassungsart = @erfassungsart and GrundlagenId = @grundlagenId and (isnull(IstGedruckt, 0) = 0 or isnull(IstExportiert, 0) = 0)";
            return mandant.MainDevice.QueryFirstOrDefault<ErwDruckBelege>(sql, new { Mandant = mandant.Id, belId, erfassungsart = (short)erfassungsart, grundlagenId });
        }

        public static ErwDruckBelege Get(Mandant mandant, int druckbelegId)
        {
            var sql = "select top 1 * from abaErwDrucksteuerungBelege with (nolock) where Mandant = @Mandant and ID = @druckbelegId";
            return mandant.MainDevice.QueryFirstOrDefault<ErwDruckBelege>(sql, new { Mandant = mandant.Id, druckbelegId});
        }

        /// <summary>
        /// ExecuteScalar runs the insert together with SCOPE_IDENTITY and writes the converted
        /// result into item.ID.
        /// </summary>
        public static void Insert(Mandant mandant, ErwDruckBelege item)
        {
            item.ID = mandant.MainDevice.ExecuteScalar<int>(InsertStatement, item);
        }

        public static void Update(Mandant mandant, ErwDruckBelege item)
        {
            mandant.MainDevice.Execute(UpdateStatement, item);
        }
    }
}
