/*
 * Writes one split share of an additional-cost item as a row of the DAO table
 * abaTblPrintZusatzkostenSplit and returns whether it wrote. It takes the parent cost item from
 * the split's collection and gets a print index from the add-in. It then adds a row to an empty
 * recordset, fills it from the split, its position info and the client, and saves and closes the
 * recordset.
 */
using System;
using DAO;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Print.PrintAddin
{
    public static class ZusatzkostenSplitItemPrintHelper
    {
        public static bool PrintPrepareBeleg(Mandant man, ZusatzkostenSplitItem zkSplitItem,
                    ZusatzkostenPrintAddIn printAddIn, Beleg beleg, int posIndex)
        {
            // Only the client, add-in and document are checked before writing, and false here
            // means no row was written.
            if (man != null && printAddIn != null && beleg != null)
            {
                ZusatzkostenItem parentItem = zkSplitItem.ParentCollection.ParentZusatzkostenItem;

                int druckIndex = printAddIn.GetNextPrintIndex("abaTblPrintZusatzkostenSplit", "DruckIndex");

                // WHERE 1=2 returns no rows, so the recordset serves only as the table's schema
                // for AddNew.
                Recordset rs = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintZusatzkostenSplit WHERE 1=2", Type.Missing, Type.Missing, Type.Missing);
                rs.AddNew();
                rs.Fields["ID"].Value = posIndex;
                rs.Fields["ConnId"].Value = man.MultiUserServiceMain.ConnectionId;
                rs.Fields["InfodruckId"].Value = 0;
                rs.Fields["InfodruckDatum"].Value = DateTime.Now;
                rs.Fields["DruckIndex"].Value = druckIndex;
                rs.Fields["BelID"].Value = beleg.Handle;
                // Without position info, BelPosID is 0 and the text columns below are empty, so
                // the row is still written.
                if (zkSplitItem.ParentPosInfo != null)
                    rs.Fields["BelPosID"].Value = zkSplitItem.ParentPosInfo.PosHandle;
                else
                    rs.Fields["BelPosID"].Value = 0;
                rs.Fields["ZusatzkostenID"].Value = parentItem.Id;
                rs.Fields["SplitID"].Value = zkSplitItem.Id;
                rs.Fields["Faktor"].Value = zkSplitItem.Faktor;
                rs.Fields["BetragEW"].Value = zkSplitItem.BetragEW;
                rs.Fields["UmlageBasis"].Value = zkSplitItem.UmlageBasis;
                rs.Fields["UmlageBasisME"].Value = zkSplitItem.UmlageBasisME;
                rs.Fields["Wkz"].Value = man.WaehrungsManager.GetEigenwaehrung(-1).Wkz;
                if (zkSplitItem.ParentPosInfo != null)
                {
                    rs.Fields["Position"].Value = zkSplitItem.ParentPosInfo.Position;
                    rs.Fields["Artikelnummer"].Value = zkSplitItem.ParentPosInfo.Artikelnummer;
                    rs.Fields["ArtikelBezeichnung1"].Value = zkSplitItem.ParentPosInfo.Bezeichnung1;

                    // The contract handle comes from the split itself but is stored only when
                    // position info exists; otherwise 0 is stored.
                    rs.Fields["RahmenvertragId"].Value = zkSplitItem.RahmenvertragsHandle;
                }
                else
                {
                    rs.Fields["Position"].Value = string.Empty;
                    rs.Fields["Artikelnummer"].Value = string.Empty;
                    rs.Fields["ArtikelBezeichnung1"].Value = string.Empty;
                    rs.Fields["RahmenvertragId"].Value = 0;
                }
                // Update stores the new row, and Close releases the recordset before the next call
                // opens a new one.
                rs.Update(UpdateType: 1, Force: false);
                rs.Close();

                return true;
            }
            else
                return false;
        }
    }
}
