/*
 * Reads and writes log rows of delivery-date shifts for one Mandant, each carrying a Status stored
 * as the short value of Enums.LieferscheinVerschiebungStatus. Reads filter by status and
 * optionally by BelID, Save inserts a row and stores its identity on the item, and Delete removes
 * one row by ID. DeleteUnverarbeitet drops the status-0 rows of a variant, and UpdateStatus moves
 * all rows of a BelID to a new status.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    public static class VerfuegbarkeitProtokollData
    {
        #region Constants

        public const string Table = "tAbaVerfuegbarkeitLieferterminProtokoll";

        private const string IgnoreProperties = "ID";

        #endregion Constants

        #region Get

        public static IEnumerable<VerfuegbarkeitProtokollItem> Get(Mandant mandant, Enums.LieferscheinVerschiebungStatus lieferscheinVerschiebungStatus)
        {
            const string sql = "select * from tAbaVerfuegbarkeitLieferterminProtokoll with (readuncommitted) where Mandant = @Mandant and Status = @LieferscheinVerschiebungStatus";

            // The enum is passed as short so it matches the stored Status value.
            return mandant.MainDevice.Query<VerfuegbarkeitProtokollItem>(sql, new { Mandant = mandant.Id, LieferscheinVerschiebungStatus = (short)lieferscheinVerschiebungStatus });
        }

        public static IEnumerable<VerfuegbarkeitProtokollItem> Get(Mandant mandant, int belId, Enums.LieferscheinVerschiebungStatus lieferscheinVerschiebungStatus)
        {
            const string sql = "select * from tAbaVerfuegbarkeitLieferterminProtokoll with (readuncommitted) where Mandant = @Mandant and BelID = @belId and Status = @LieferscheinVerschiebungStatus";

            return mandant.MainDevice.Query<VerfuegbarkeitProtokollItem>(sql, new { Mandant = mandant.Id, belId, LieferscheinVerschiebungStatus = (short)lieferscheinVerschiebungStatus });
        }

        #endregion Get

        #region Save, Delete

        public static void Save(Mandant mandant, VerfuegbarkeitProtokollItem item)
        {
            string sql = SqlBuilder.GetSqlInsertString<VerfuegbarkeitProtokollItem>(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), Table, null, IgnoreProperties);
            sql += "; select SCOPE_IDENTITY();";

            // Insert and SCOPE_IDENTITY run as one batch, so the item receives its new ID.
            item.ID = mandant.MainDevice.ExecuteScalar<int>(sql, item);
        }

        public static void Delete(Mandant mandant, VerfuegbarkeitProtokollItem item)
        {
            // The Mandant filter means an ID belonging to another Mandant deletes nothing.
            const string sql = "delete from tAbaVerfuegbarkeitLieferterminProtokoll where Mandant = @Mandant and ID = @ID";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, item.ID });
        }

        public static void DeleteUnverarbeitet(Mandant mandant, string artikelnummer, int auspraegungId)
        {
            // The status is fixed to 0 in the SQL rather than taken from the enum.
            string sql = "delete from tAbaVerfuegbarkeitLieferterminProtokoll where Mandant = @Mandant and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and [Status] = 0";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, artikelnummer, auspraegungId });
        }

        public static void UpdateStatus(Mandant mandant, int belId, Enums.LieferscheinVerschiebungStatus lieferscheinVerschiebungStatus)
        {
            // Rows already at the target status are excluded, so only rows that actually change
            // are updated.
            const string sql = "update tAbaVerfuegbarkeitLieferterminProtokoll set Status = @LieferscheinVerschiebungStatus where Mandant = @Mandant and BelID = @belId and Status != @LieferscheinVerschiebungStatus";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, belId, LieferscheinVerschiebungStatus = (short)lieferscheinVerschiebungStatus });
        }

        #endregion Save, Delete
    }
}
