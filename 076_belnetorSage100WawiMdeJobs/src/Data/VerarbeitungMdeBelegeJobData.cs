/*
 * Lists the MDE Belege that are due for automatic processing, oldest first, optionally capped by a
 * top count.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Mde.Jobs.Data
{
    public static class VerarbeitungMdeBelegeJobData
    {
        public static IEnumerable<MdeBelegKey> GetBelege2Verarbeiten(Mandant man,
            int selectTopData)
        {
            // {0} receives the optional "top N" clause. A Beleg qualifies only when ScanModus and
            // Status are 0 or NULL, it is neither processed nor a Sollbeleg, and its Belegart is
            // flagged IstAutoVerarbeiten with a Command containing "Version:=Sage100". Ordering by
            // Belegdatum, then MdeBelID, makes older Belege go first when the cap cuts the list.
            const string query = @"SELECT DISTINCT {0}
                                    CONVERT(varchar(128), abaMdeBelege.RowGUID) AS RowGUID, 
                                    abaMdeBelege.SessionID, 
                                    abaMdeBelege.MachineID,  
                                    abaMdeBelege.MdeBelID, 
                                    abaMdeBelege.MdeBelegkennzeichen,
                                    abaMdeBelege.Belegdatum
                                    FROM abaMdeBelege WHERE abaMdeBelege.Mandant = @mandant 
                                    AND ISNULL(abaMdeBelege.ScanModus, 0) = 0 AND abaMdeBelege.IstVerarbeitet = 0 
                                    AND abaMdeBelege.IstSollbeleg = 0 
                                    AND ISNULL(abaMdeBelege.Status, 0) = 0 " +
                                    " AND abaMdeBelege.MdeBelegKennzeichen IN (select Kennzeichen from abaMdeBelegarten where IstAutoVerarbeiten = -1 and Command LIKE '%Version:=Sage100%') " +
                                    "ORDER BY abaMdeBelege.Belegdatum, abaMdeBelege.MdeBelID";

            var sql = string.Format(query,
                (selectTopData > 0 ? string.Format("top {0}",
                selectTopData) : ""));

            return man.MainDevice.Query<MdeBelegKey>(
                sql,
                new { mandant = man.Id },
                true);
        }
    }
}
