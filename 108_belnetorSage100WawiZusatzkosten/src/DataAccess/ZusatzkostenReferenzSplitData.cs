/*
 * Reads the split rows of the cost rows that reference a given document or line. It joins the
 * split table to its cost table and filters on the cost row's reference columns with the same
 * conditions ZusatzkostenReferenzData uses. Both table names come from the table kind and save
 * mode, and the reference type filtered on comes from the referenced document's kind.
 */
using System.Collections.Generic;

using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    /// <summary>
    /// data for Zusatzkosten-Referenz on Erfassung screen
    /// </summary>
    public static class ZusatzkostenReferenzSplitData
    {
        #region Constants

        /// <summary>
        /// These are the same conditions as in ZusatzkostenReferenzData, but qualified with the tZk
        /// alias, because both joined tables have a Mandant column.
        /// </summary>
        private const string ParentClauseBel = "tZk.Mandant=@Mandant AND tZk.ReferenzTyp = @ReferenzTyp AND tZk.ReferenzBelID = @ReferenzBelID AND ISNULL(tZk.ReferenzBelPosID, 0) = 0";
        private const string ParentClauseBelPos = "tZk.Mandant=@Mandant AND tZk.ReferenzTyp = @ReferenzTyp AND tZk.ReferenzBelID = @ReferenzBelID AND tZk.ReferenzBelPosID = @ReferenzBelPosID";
        private const string ParentClauseArchivBel = "tZk.Mandant=@Mandant AND tZk.ReferenzTyp = @ReferenzTyp AND tZk.ReferenzBelID = @ReferenzBelID AND ISNULL(tZk.ReferenzBelPosID, 0) = 0 AND tZk.AenderungsNr=@AenderungsNr";
        private const string ParentClauseArchivBelPos = "tZk.Mandant=@Mandant AND tZk.ReferenzTyp = @ReferenzTyp AND tZk.ReferenzBelID = @ReferenzBelID AND tZk.ReferenzBelPosID = @ReferenzBelPosID AND tZk.AenderungsNr=@AenderungsNr";
        #endregion Constants

		#region Public
		internal static IList<BelegeZusatzkostenSplitDataItem> GetAbfData(Mandant man, short mandantId, int belId, int belPosId, int aenderungsNummer, Erfassungsart belegErfassungsart, Erfassungsart tblErfassungsart, ZkEnum.SaveMode saveMode)
		{
			var referenzTyp = belegErfassungsart == Erfassungsart.BelegErfassungEK ? "EK" : "VK";
			var zktblname = ZusatzkostenItemData.GetTableName(tblErfassungsart, saveMode);
			var zktblsplitname = ZusatzkostenSplitItemData.GetTableName(tblErfassungsart, saveMode);
			// Along with all split columns, the cost row's three reference columns come back on
			// each split.
			string selectStmt = "SELECT " + zktblsplitname + ".*";
			selectStmt += " , tZk.ReferenzTyp, tZk.ReferenzBelID, tZk.ReferenzBelPosID";
			selectStmt = selectStmt +
						 " FROM " + zktblsplitname +
						 " INNER JOIN " + zktblname + "  tZk " +
						 "  ON tZk.Mandant=" + zktblsplitname + ".Mandant AND tZk.BelID=" + zktblsplitname + ".BelID AND tZk.ID=" + zktblsplitname + ".ID";
			// In archive mode the join also matches AenderungsNr, so a split pairs only with the
			// cost row of the same change number.
			if (saveMode == ZkEnum.SaveMode.Archive)
			{
				selectStmt = selectStmt + " AND tZk.AenderungsNr=" + zktblsplitname + ".AenderungsNr";
			}
			object parameter;
			if (saveMode == ZkEnum.SaveMode.Archive)
			{
				// Line ID 0 selects document-level references, where the cost row's
				// ReferenzBelPosID is NULL or 0; any other value matches that line exactly.
				if (belPosId == 0)
					selectStmt += " WHERE " + ParentClauseArchivBel;
				else
					selectStmt += " WHERE " + ParentClauseArchivBelPos;

				parameter = new
				{
					Mandant = mandantId,
					ReferenzTyp = referenzTyp,
					ReferenzBelID = belId,
					ReferenzBelPosID = belPosId,
					AenderungsNr = aenderungsNummer
				};
			}
			else
			{
				if (belPosId == 0)
					selectStmt += " WHERE " + ParentClauseBel;
				else
					selectStmt += " WHERE " + ParentClauseBelPos;

				parameter = new
				{
					Mandant = mandantId,
					ReferenzTyp = referenzTyp,
					ReferenzBelID = belId,
					ReferenzBelPosID = belPosId
				};
			}
			IList<BelegeZusatzkostenSplitDataItem> zusatzkostenDataItems = new List<BelegeZusatzkostenSplitDataItem>();
			zusatzkostenDataItems.AddRange(man.MainDevice.Query<BelegeZusatzkostenSplitDataItem>(selectStmt, parameter));
			return zusatzkostenDataItems;
		}
		#endregion Public
		
	}
}
