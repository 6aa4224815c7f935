/*
 * Reads and marks pending scale commands in the abaWaageSendCommand table for one client. Get
 * returns the rows not yet processed for one scale, and SetImportiertKennzeichen stamps a row as
 * processed so it is not returned again.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Waage
{
    /// <summary>
    /// Zugriff auf die Kommandos an die Waage.
    /// </summary>
    public static class WaageCommandData
    {
        /// <summary>
        /// Holt unverarbeitete Waagenkommandos einer Waage
        /// </summary>
        public static IEnumerable<WaageCommandItem> Get(Mandant mandant, int waageId)
        {
            // A null WaageId is treated as 0, so waageId 0 also returns commands without a scale;
            // a null VerarbeitetAm marks a row as pending.
            string sql = "select * from abaWaageSendCommand where Mandant = @Mandant and isnull(WaageId, 0) = @waageId " +
                "and VerarbeitetAm is null";

            return GenericDeviceDapper.Query<WaageCommandItem>(mandant.MainDevice, sql,
                new { Mandant = mandant.Id, waageId }, true);
        }

        /// <summary>
        /// Setzt das Importiert-Kennzeichen einer WaageCommand-Entry.
        /// </summary>
        public static void SetImportiertKennzeichen(Mandant mandant, WaageCommandItem item)
        {
            // The database server's own clock supplies the processing time.
            string sql = "update abaWaageSendCommand set VerarbeitetAm = GetDate() where Mandant = @Mandant and ID = @ID";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id, item.ID });
        }
    }
}
