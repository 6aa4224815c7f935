/*
 * Finds the target documents of a picking-store setting's MDE document type in two steps: a query
 * for their keys (session, machine, document id) in abaMdeBelege, then a full load of each key
 * through MdeBelegeData in standard table mode.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using Dapper;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Freigabe.Helpers
{
    /// <summary>
    /// The MDE target documents (IstSollBeleg = -1) of the MDE document type of a picking-store
    /// setting, loaded with their properties.
    /// </summary>
    public static class FreigabeHelperKommLager
    {
        public static List<MdeBeleg> GetFreigabeBelege(Mandant man, MdeKommLagerProperty kommLager, bool nurUnbearbeitet)
        {
            string sql = "select SessionID, MachineID, MdeBelID from abaMdeBelege where Mandant = @Mandant and MdeBelegkennzeichen = @MdeBelegkennzeichen and IstSollBeleg = -1";
            // With nurUnbearbeitet, rows whose IstBearbeitet is null count as unprocessed, like 0.
            if (nurUnbearbeitet)
                sql += " and isnull(IstBearbeitet, 0) = 0";
            var conn = man.MainDevice.RealConnection();
            var trans = man.MainDevice.RealTransaction();
            var keys = conn.Query<MdeBelegKey>(sql, new { Mandant = man.Id, kommLager.MdeBelegkennzeichen }, trans).ToList();
            // Loads that return null are dropped, so the result can hold fewer documents than
            // keys.
            return keys.Select(k => MdeBelegeData.Get(conn, trans, man.Id, k.SessionID, k.MachineID, k.MdeBelID, TableMode.Standard))
                .Where(b => b != null).ToList();
        }
    }
}
