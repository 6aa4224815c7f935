/*
 * Writes one additional-cost item as a row of the DAO print table abaTblPrintZusatzkosten and
 * returns whether it wrote. It gets a print index from the add-in, opens an empty recordset on the
 * table and fills every column from the item, its cost type and the client. It then saves and
 * closes the recordset.
 */
using System;
using DAO;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;

using belnetor.Sage100.Wawi.Zusatzkosten.Helper;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Print.PrintAddin
{
    public static class ZusatzkostenItemPrintHelper
    {
        public static bool PrintPrepareBeleg(Mandant man, ZusatzkostenItem zkItem, belnetor.Sage100.Wawi.Zusatzkosten.Print.PrintAddin.ZusatzkostenPrintAddIn printAddIn, Beleg beleg, int posIndex)
        {
            // With no client, add-in or document, nothing is written and false is returned, which
            // makes the caller write no further rows.
            if (man != null && printAddIn != null && beleg != null)
            {
                int druckIndex = printAddIn.GetNextPrintIndex("abaTblPrintZusatzkosten", "DruckIndex");
                // WHERE 1=2 matches no row, so the recordset supplies only the table's columns for
                // AddNew.
                Recordset rs = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintZusatzkosten WHERE 1=2", Type.Missing, Type.Missing, Type.Missing);
                rs.AddNew();
                // ID is the caller's shared position index, the same for every row of one call.
                // The DruckIndex from GetNextPrintIndex keeps the key (ConnID, ID, InfodruckId,
                // InfodruckDatum, DruckIndex) distinct; for example, two items with ID 5 get
                // different DruckIndex values.
                rs.Fields["ID"].Value = posIndex;
                rs.Fields["ConnId"].Value = man.MultiUserServiceMain.ConnectionId;
                rs.Fields["InfodruckId"].Value = 0;
                rs.Fields["InfodruckDatum"].Value = DateTime.Now;
                rs.Fields["DruckIndex"].Value = druckIndex;
                rs.Fields["BelID"].Value = beleg.Handle;
                rs.Fields["ZusatzkostenID"].Value = zkItem.Id;
                rs.Fields["Kostenart"].Value = zkItem.Kostenart;
                rs.Fields["Bezeichnung"].Value = zkItem.ZusatzkostenArt.Bezeichnung;
                rs.Fields["GesamtBetragEW"].Value = zkItem.GesamtBetragEw;
                rs.Fields["UmlageBasis"].Value = zkItem.UmlageBasis;
                rs.Fields["UmlageBasisME"].Value = zkItem.UmlageBasisME;
                rs.Fields["Umlageverfahren"].Value = (short)zkItem.ZusatzkostenArt.Umlageverfahren;
                rs.Fields["UmlageverfahrenBezeichnung"].Value = BasicFunctions.ZusatzkostenUmlageverfahrenBezeichnung(zkItem.ZusatzkostenArt.Umlageverfahren);
                rs.Fields["Preisfindung"].Value = zkItem.ZusatzkostenArt.Preisfindung;
                rs.Fields["Betrag"].Value = zkItem.Betrag;
                rs.Fields["Prozentsatz"].Value = zkItem.Prozentsatz;
                rs.Fields["Kreditor"].Value = zkItem.Kreditor;
                rs.Fields["KreditorBezeichnung"].Value = BasicFunctions.KreditorMatchcode(man, zkItem.Kreditor);
                rs.Fields["Sachkonto"].Value = zkItem.ZusatzkostenArt.Sachkonto;
                rs.Fields["Gegenkonto"].Value = zkItem.ZusatzkostenArt.Gegenkonto;
                rs.Fields["Prioritaet"].Value = zkItem.ZusatzkostenArt.Prioritaet;
                rs.Fields["Wkz"].Value = man.WaehrungsManager.GetEigenwaehrung(-1).Wkz;
                rs.Fields["Rechnungskostenart"].Value = zkItem.ZusatzkostenArt.Rechnungskostenart;
                rs.Update(UpdateType: 1, Force: false);
                rs.Close();

                return true;
            }
            else
                return false;
        }
    }
}
