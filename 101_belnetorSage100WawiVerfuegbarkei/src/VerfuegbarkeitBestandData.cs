/*
 * Stores stock rows in tAbaVerfuegbarkeitBestand per multi-user connection and turns them into
 * USER_MengeVerfuegbarHeute on the variant rows. Get, Save and the per-variant Delete are bound to
 * the current connection id, so parallel sessions keep separate rows. The Mandant-wide Delete also
 * removes rows of any connection older than 14 days. SetArtikelVerfuegbarkeitMenge derives the
 * quantity of one variant from that connection's rows. SetArtikelVerfuegbarkeitMengeHSL then
 * derives the quantity of StuecklistenTyp-2 articles from their components' quantities, and
 * GetArtikelVerfuegbarkeitMengeNegativ lists variants left with a negative quantity.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    public static class VerfuegbarkeitBestandData
    {
        #region Constants

        /// <summary>
        /// Target table for the insert that Save generates.
        /// </summary>
        public const string Table = "tAbaVerfuegbarkeitBestand";

        /// <summary>
        /// ID is assigned by the database and read back after the insert.
        /// </summary>
        private const string IgnoreProperties = "ID";

        #endregion Constants

        #region Get

        public static IEnumerable<VerfuegbarkeitBestandItem> Get(Mandant mandant)
        {
            // Only rows written under the current connection id are returned.
            const string sql = "select * from tAbaVerfuegbarkeitBestand with (readuncommitted) where Mandant = @Mandant and ConnId = @ConnId";

            return mandant.MainDevice.Query<VerfuegbarkeitBestandItem>(sql, new { Mandant = mandant.Id, ConnId = mandant.MultiUserServiceMain.ConnectionId });
        }

        public static IEnumerable<VerfuegbarkeitBestandItem> Get(Mandant mandant, string artikelnummer, int auspraegungId)
        {
            string sql = "select * from tAbaVerfuegbarkeitBestand with (readuncommitted) where Mandant = @Mandant and ConnId = @ConnId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId";

            return mandant.MainDevice.Query<VerfuegbarkeitBestandItem>(sql, new { Mandant = mandant.Id, ConnId = mandant.MultiUserServiceMain.ConnectionId, artikelnummer, auspraegungId });
        }

        #endregion Get

        #region Save, Delete

        public static void Save(Mandant mandant, VerfuegbarkeitBestandItem item)
        {
            string sql = SqlBuilder.GetSqlInsertString<VerfuegbarkeitBestandItem>(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), Table, null, IgnoreProperties);
            // Insert and SCOPE_IDENTITY run as one batch, so the new ID is written back onto the
            // item.
            sql += "; select SCOPE_IDENTITY();";

            item.ID = mandant.MainDevice.ExecuteScalar<int>(sql, item);
        }

        public static void Delete(Mandant mandant)
        {
            // Removes all rows of this connection, plus rows of any connection whose Datum is at
            // least 14 days before now. A null Datum is replaced by the current time, so such rows
            // never count as old. For example, a run at noon on the 20th removes foreign rows
            // dated at or before noon on the 6th.
            const string sql = "SET DATEFORMAT dmy;" +
                         " delete from tAbaVerfuegbarkeitBestand where Mandant = @Mandant and (ConnID = @ConnId or isnull(Datum, Getdate()) <= Dateadd(D, -14, GetDate()))";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, ConnId = mandant.MultiUserServiceMain.ConnectionId });
        }

        public static void Delete(Mandant mandant, string artikelnummer, int auspraegungId)
        {
            // Clears only this connection's rows for the variant, so a following run of Saves
            // replaces the variant's set instead of adding to it.
            string sql = "delete from tAbaVerfuegbarkeitBestand where Mandant = @Mandant and ConnID = @ConnId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, ConnId = mandant.MultiUserServiceMain.ConnectionId, artikelnummer, auspraegungId });
        }

        #endregion Save, Delete

        #region SetArtikelVerfuegbarkeitMenge

        public static IEnumerable<VerfuegbarkeitBestandItem> GetArtikelVerfuegbarkeitMenge(Mandant mandant, int maxId)
        {
            // DISTINCT collapses a variant queued several times into one row. The article filter
            // matches the one in SaveInitial, and ID <= maxId limits the result to a snapshot of
            // the queue. Only the three key columns are selected.
            const string sql = "SELECT DISTINCT b.Artikelnummer, b.AuspraegungID, b.Mandant FROM tAbaVerfuegbarkeitArtikel b WITH (ReadUnCommitted) INNER JOIN ELBELORArtikel a WITH (ReadUnCommitted) ON a.Mandant = b.Mandant AND a.Artikelnummer = b.Artikelnummer WHERE b.Mandant = @Mandant and ISNULL(a.Aktiv, 0) = -1 AND a.Lagerfuehrung = -1 AND a.StuecklistenTyp <> 2 AND b.[ID] <= @maxId";

            return mandant.MainDevice.Query<VerfuegbarkeitBestandItem>(sql, new { Mandant = mandant.Id, maxId });
        }

        public static IEnumerable<VerfuegbarkeitBestandItem> GetArtikelVerfuegbarkeitMengeNegativ(Mandant mandant, bool checkLieferterminVerschiebung)
        {
            // Returns active variants whose USER_MengeVerfuegbarHeute (null read as 0) is below
            // zero. Lieferdatum is the earliest delivery date among stock rows of the variant with
            // negative Bestand and ConnID up to the current one, and it stays null when no such
            // row exists.
            string sql = "SET DATEFORMAT dmy; " +
                "SELECT av.Artikelnummer, av.AuspraegungID, av.Mandant, isnull(av.USER_MengeVerfuegbarHeute, 0) as Menge, " +
                "(select min(b.Lieferdatum) from tAbaVerfuegbarkeitBestand b with (readuncommitted) " +
                "   where b.Mandant = av.Mandant and b.Artikelnummer = av.Artikelnummer and b.AuspraegungID = av.AuspraegungID " +
                "   and isnull(b.Bestand, 0) < 0 and b.ConnID <= @ConnId) as Lieferdatum " +
                "FROM ELBELORArtikelVarianten av WITH (ReadUnCommitted) " +
                "INNER JOIN ELBELORArtikel a WITH (ReadUnCommitted) ON a.Mandant = av.Mandant AND a.Artikelnummer = av.Artikelnummer " +
                "WHERE av.Mandant = @Mandant and ISNULL(a.Aktiv, 0) = -1 AND isnull(av.USER_MengeVerfuegbarHeute, 0) < 0";

            // When true, variants whose done-marker is already set are left out.
            if (checkLieferterminVerschiebung)
	            sql += "  AND av.USER_VerschiebungLieferterminDone is null";

            return mandant.MainDevice.Query<VerfuegbarkeitBestandItem>(sql, new { Mandant = mandant.Id, ConnId = mandant.MultiUserServiceMain.ConnectionId });
        }

        public static void ResetArtikelVerfuegbarkeitMenge(Mandant mandant, int maxId)
        {
            // Sets the quantity to 0 only for variants queued with ID up to maxId whose current
            // value is nonzero, so unchanged zero rows are not written.
            const string sql = "UPDATE av SET USER_MengeVerfuegbarHeute = 0 " +
                               " FROM ELBELORArtikelVarianten av with (readuncommitted) INNER JOIN ELBELORArtikel a with (readuncommitted) ON a.Mandant = av.Mandant " +
                               " AND a.Artikelnummer = av.Artikelnummer INNER JOIN tAbaVerfuegbarkeitArtikel b with (readuncommitted) ON b.Mandant = av.Mandant " +
                               " AND b.Artikelnummer = av.Artikelnummer AND b.AuspraegungID = av.AuspraegungID WHERE av.Mandant = @Mandant AND ISNULL(av.USER_MengeVerfuegbarHeute, 0) <> 0 " +
                               " AND b.[ID] <= @maxId";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, maxId });
        }

        /// <summary>
        /// The IIF expression picks its source by the article's USER_OCDate, where a missing date
        /// counts as past. If that date is later than now, the result is the smallest positive
        /// Bestand of this connection's rows for the variant; otherwise it is the smallest Bestand
        /// of any sign. With no matching row the result is 0. For example, rows 5, -2 and 8 give 5
        /// with a future date and -2 without one.
        /// </summary>
        public static void SetArtikelVerfuegbarkeitMenge(Mandant mandant, string artikelnummer, int auspraegungId)
        {
	        // Lieferdatum, wenn EK erwartet
	        string iifLieferdatum = " IIF(isnull((Select Top 1 a.USER_OCDate from ELBELORArtikel a where a.Mandant = @Mandant and a.Artikelnummer = @artikelnummer),'30.12.1899') > getdate() " +
	                                " , ISNULL((SELECT MIN(Bestand) FROM tAbaVerfuegbarkeitBestand b with (readuncommitted) WHERE b.Mandant = av.Mandant " +
			                                $"          AND b.Artikelnummer = av.Artikelnummer AND b.AuspraegungID = av.AuspraegungID and b.Bestand > 0 and b.ConnID = @ConnId), 0)" +
                                ", ISNULL((SELECT MIN(Bestand) FROM tAbaVerfuegbarkeitBestand b with (readuncommitted) WHERE b.Mandant = av.Mandant " +
			                                "         AND b.Artikelnummer = av.Artikelnummer AND b.AuspraegungID = av.AuspraegungID and b.ConnID = @ConnId), 0))";

	        // The same expression is repeated in the WHERE clause, so the variant row is written
	        // only when the value actually changes. DATEFORMAT dmy is needed to parse the date
	        // literal inside the expression.
	        string sql = "SET DATEFORMAT dmy; " +
                         " UPDATE av SET USER_MengeVerfuegbarHeute = " + iifLieferdatum +
                         " FROM ELBELORArtikelVarianten av WHERE Mandant = @Mandant AND Artikelnummer = @artikelnummer AND AuspraegungID = @auspraegungId" +
                         " AND ISNULL(USER_MengeVerfuegbarHeute,0) <> ISNULL(" + iifLieferdatum + ",0)";
            
            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, ConnId = mandant.MultiUserServiceMain.ConnectionId, artikelnummer, auspraegungId });
        }

        public static void SetArtikelVerfuegbarkeitMengeHSL(Mandant mandant)
        {
            // For variants of active articles with Stuecklistentyp 2, the quantity is the smallest
            // component quantity divided by that component's st.Menge. For example, components
            // with 10 at Menge 2 and 9 at Menge 3 give 5 and 3, so the result is 3. Rows whose
            // value already matches are skipped.
            const string sql = "SET DATEFORMAT dmy; " +
                "UPDATE ELBELORArtikelVarianten " +
                "SET USER_MengeVerfuegbarHeute = verfuegHSL.VerfuegbarHL " +
                "FROM ELBELORArtikelVarianten " +
                "RIGHT JOIN " +
                " (SELECT avHSL.Artikelnummer, avHSL.AuspraegungID, MIN(isnull(avEle.USER_MengeVerfuegbarHeute, 0) / st.Menge) AS VerfuegbarHL, avHSL.Mandant " +
                " FROM ELBELORArtikel a " +
                " INNER JOIN ELBELORArtikelVarianten avHSL ON a.Artikelnummer = avHSL.Artikelnummer AND a.Mandant = avHSL.Mandant " +
                " INNER JOIN ELBELORArtikelStueckliste st ON avHSL.Mandant = st.Mandant AND avHSL.Artikelnummer = st.Stueckliste " +
                " RIGHT JOIN ELBELORArtikelVarianten AS avEle ON avEle.Artikelnummer = st.Element AND avEle.Mandant = st.Mandant " +
                " AND avEle.AuspraegungID = st.AuspraegungID " +
                " WHERE a.Mandant = @Mandant and a.Aktiv = -1 AND a.Stuecklistentyp = 2 " +
                " GROUP BY avHSL.Mandant, avHSL.Artikelnummer, avHSL.AuspraegungID " +
                ") verfuegHSL ON ELBELORArtikelVarianten.Mandant = verfuegHSL.Mandant " +
                "AND ELBELORArtikelVarianten.Artikelnummer = verfuegHSL.Artikelnummer " +
                "AND ELBELORArtikelVarianten.AuspraegungID = verfuegHSL.AuspraegungID " +
                "WHERE ISNULL(USER_MengeVerfuegbarHeute,0) <> ISNULL(verfuegHSL.VerfuegbarHL,0)";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id });
        }

        #endregion SetArtikelVerfuegbarkeitMenge
    }
}
