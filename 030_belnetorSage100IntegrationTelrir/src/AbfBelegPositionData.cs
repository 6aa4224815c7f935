/*
 * Marks purchase or sales document positions of one Mandant as done by setting IstErledigt to -1
 * for all given BelPosIDs in a single update statement.
 */
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;

namespace belnetor.Sage100.Integration.Telrirel
{
    /// <summary>
    /// Zusätzliche Datenzugriff-Methoden die für ABF benötigt werden.
    /// </summary>
    public static class AbfBelegPositionData
    {
        public static void BelegPositionErledigen(Mandant mandant, int[] belPosIds, Erfassungsart erfassungsart)
        {
            // Only Bestellung selects the EK positions table; every other Erfassungsart updates
            // the VK table. The id array is passed as a single parameter for the in list.
            var isEk = erfassungsart == Erfassungsart.Bestellung;
            string sql = string.Format("update {0} set IstErledigt = -1 where Mandant = @manId and BelPosID in @belPosIds",
                isEk ? "KHKEKBelegePositionen" : "KHKVKBelegePositionen");
            mandant.MainDevice.Execute(sql, new { manId = mandant.Id, belPosIds});
        }
    }
}
