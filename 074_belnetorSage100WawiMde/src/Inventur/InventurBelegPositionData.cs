// Missing own class named by 077 (MdeInventurSetEditFlag) in belnetor.Sage100.Integration.Lager.Inventur, beside
// InventurBelegData: the positions of a count list (KHKIVBelegePositionen).
using Dapper;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Lager.Inventur
{
    public static class InventurBelegPositionData
    {
        /// <summary>Marks the positions of the count list as edited (EditFlag), as a count entered by hand is.</summary>
        public static void SetInventurEditFlag(Mandant mandant, int zaehllisteId)
        {
            mandant.MainDevice.RealConnection().Execute("update KHKIVBelegePositionen set EditFlag = -1 where Mandant = @Mandant and ZaehllisteID = @ZaehllisteID",
                new { Mandant = mandant.Id, ZaehllisteID = zaehllisteId }, mandant.MainDevice.RealTransaction());
        }
    }
}
