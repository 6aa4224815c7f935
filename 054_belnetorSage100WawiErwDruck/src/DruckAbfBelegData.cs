/*
 * Reads print-interception data for a Mandant: GetDruckprozess returns the print process key
 * linked to one Beleg, and GetAbfBelege maps the rows of a caller-named table or view to
 * DruckAbfBeleg.
 */
using System.Collections.Generic;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.ErwDruck
{
    public static class DruckAbfBelegData
    {
        /// <summary>
        /// Joins Druckbelege to their Kennzeichen rows by TAN and returns DruckprozessTAN of the
        /// first match; there is no order, so when several rows match, which one is returned is not
        /// fixed.
        /// </summary>
        public static int GetDruckprozess(Mandant mandant, int belId, Erfassungsart erfassungsart)
        {
            var sql = "select dp.DruckprozessTAN from ELBELORDruckprozesseDruckbelege2 dp with (nolock) " +
                      " inner join ELBELORDruckbelegeKennzeichen dbk with (nolock) on dbk.DruckbelegTAN = dp.TAN " +
                      "where dbk.Mandant = @Mandant and BelID = @belId and Typ = @erfassungsart";
            return mandant.MainDevice.QueryFirstOrDefault<int>(sql, new { Mandant = mandant.Id, belId, erfassungsart });
        }

        public static IEnumerable<DruckAbfBeleg> GetAbfBelege(Mandant mandant, string tableView, Erfassungsart erfassungsart)
        {
            // tableView becomes part of the SQL text, so it must name a source that has these
            // columns and Mandant; Erfassungsart is echoed from the parameter into every row.
            var sql = "select BelId, @erfassungsart as Erfassungsart, Formularvariante, Belegkennzeichen, Bearbeiter " +
                      "from " + tableView + " db with (nolock) " +
                      "where db.Mandant = @Mandant";
            return mandant.MainDevice.Query<DruckAbfBeleg>(sql, new { Mandant = mandant.Id, erfassungsart = (short)erfassungsart }, true);
        }
    }
}
