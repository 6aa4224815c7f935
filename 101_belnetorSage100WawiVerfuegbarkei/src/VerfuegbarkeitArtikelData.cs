/*
 * Keeps the per-Mandant queue of article variants whose available quantity must be recomputed, and
 * a done-marker on each variant row. Get reads queued rows, Save inserts one row and stores its
 * new identity on the item, and SaveInitial queues every active, stock-managed variant that is not
 * yet queued. Delete removes rows up to a given ID, so a caller can process the rows it read and
 * then delete up to their highest ID while rows queued in the meantime stay.
 * SetArtikelVerfuegbarkeitLieferterminVerschiebungStatus sets or clears
 * USER_VerschiebungLieferterminDone on one variant.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    public static class VerfuegbarkeitArtikelData
    {
        #region Constants

        /// <summary>
        /// Target table for the insert that Save generates.
        /// </summary>
        public const string Table = "tAbaVerfuegbarkeitArtikel";

        /// <summary>
        /// ID is left out of the generated insert because the database assigns it, and Save reads
        /// it back through SCOPE_IDENTITY.
        /// </summary>
        private const string IgnoreProperties = "ID";

        #endregion Constants

        #region Get

        public static IEnumerable<VerfuegbarkeitArtikelItem> Get(Mandant mandant)
        {
            // The readuncommitted hint lets this read see rows from transactions that have not
            // committed yet.
            const string sql = "select * from tAbaVerfuegbarkeitArtikel with (readuncommitted) where Mandant = @Mandant";

            return mandant.MainDevice.Query<VerfuegbarkeitArtikelItem>(sql, new { Mandant = mandant.Id });
        }

        public static IEnumerable<VerfuegbarkeitArtikelItem> Get(Mandant mandant, string artikelnummer, int auspraegungId)
        {
            string sql = "select * from tAbaVerfuegbarkeitArtikel with (readuncommitted) where Mandant = @Mandant and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId";

            return mandant.MainDevice.Query<VerfuegbarkeitArtikelItem>(sql, new { Mandant = mandant.Id, artikelnummer, auspraegungId });
        }

        #endregion Get

        #region Save, Delete

        public static void Save(Mandant mandant, VerfuegbarkeitArtikelItem item)
        {
            string sql = SqlBuilder.GetSqlInsertString<VerfuegbarkeitArtikelItem>(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), Table, null, IgnoreProperties);
            // Appending SCOPE_IDENTITY runs the insert and the identity read as one batch, so
            // ExecuteScalar returns the ID of exactly this insert.
            sql += "; select SCOPE_IDENTITY();";

            item.ID = mandant.MainDevice.ExecuteScalar<int>(sql, item);
        }

        public static void SaveInitial(Mandant mandant)
        {
	        // A variant qualifies only if its article has Aktiv = -1 (null counts as inactive),
	        // Lagerfuehrung = -1 and StuecklistenTyp other than 2. The not exists clause skips
	        // variants already in the queue, so calling this again queues only new variants. Each
	        // new row gets the server time and Herkunft 'Initial'.
	        string sql = "insert into tAbaVerfuegbarkeitArtikel (Mandant, Artikelnummer, AuspraegungID, Datum, Herkunft) " +
	                     "select av.Mandant, av.Artikelnummer, av.AuspraegungID, Getdate(), 'Initial' from ELBELORArtikelVarianten av with (readuncommitted) " +
	                     "inner join ELBELORArtikel a with (readuncommitted) " +
	                     "  on a.Mandant = av.Mandant and a.Artikelnummer = av.Artikelnummer where av.Mandant = @Mandant and ISNULL(a.Aktiv, 0) = -1 AND a.Lagerfuehrung = -1 AND a.StuecklistenTyp <> 2 " +
	                     " and not exists (select 1 from tAbaVerfuegbarkeitArtikel t where t.mandant = av.mandant and t.artikelnummer = av.artikelnummer and t.auspraegungid = av.auspraegungid)";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id });
        }

        public static void Delete(Mandant mandant, int maxId)
        {
            // The delete is inclusive: with maxId 40, rows 1 to 40 go and row 41, queued later,
            // stays.
            const string sql = "delete from tAbaVerfuegbarkeitArtikel where Mandant = @Mandant and ID <= @maxId";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, maxId });
        }

        #endregion Save, Delete

        #region SetArtikelVerfuegbarkeitLieferdatum

        public static void SetArtikelVerfuegbarkeitLieferterminVerschiebungStatus(Mandant mandant, string artikelnummer, int auspraegungId, DateTime? doneDate)
        {
            // The SQL text depends on doneDate. A value is written only where the column is null
            // or different, and null clears the column only where it is set, so rows already in
            // the wanted state are not updated. SET DATEFORMAT dmy controls how date strings are
            // read in this batch.
            string sql = "SET DATEFORMAT dmy; " +
                         " UPDATE av SET USER_VerschiebungLieferterminDone = " + (doneDate != null ? "@doneDate" : "NULL") +
                         " FROM ELBELORArtikelVarianten av WHERE Mandant = @Mandant AND Artikelnummer = @artikelnummer AND AuspraegungID = @auspraegungId" +
                         " AND " + (doneDate != null ? "(USER_VerschiebungLieferterminDone IS NULL OR USER_VerschiebungLieferterminDone != @doneDate)" : "USER_VerschiebungLieferterminDone IS NOT NULL");

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, ConnId = mandant.MultiUserServiceMain.ConnectionId, artikelnummer, auspraegungId, doneDate });
        }

        #endregion SetArtikelVerfuegbarkeitLieferdatum
    }
}
