using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    /// <summary>
    /// Helper zu Abf Belegobjekten
    /// </summary>
    public static class AbfBelegHelper
    {
        /// <summary>
        /// Ermittelt die Spedition unter Kopf- und Positionsbezug, sofern von der MDE aus noch keine Spedition ermittelt wurde
        /// </summary>
        public static void SetSpedition(Mandant mandant, Beleg beleg)
        {
            // Kopf stempeln
            if (beleg.UserProperties.Contains("USER_Spedition"))
            {
                // A carrier already set by the device is kept; the header is only filled when
                // empty.
                if (!string.IsNullOrWhiteSpace(ConversionHelper.ToString(beleg.UserProperties["USER_Spedition"].Value)))
                    return;

                var kopfVersender = VersandartData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id,
                    beleg.Versand);

                // With no shipping method or no carrier on it the header stays empty, but
                // positions are still processed below.
                if (kopfVersender != null && !string.IsNullOrWhiteSpace(kopfVersender.Versender))
                    beleg.UserProperties["USER_Spedition"].Value = kopfVersender.Versender;
            }

            // zwingend, da DTC keine Kopf- und Positionsbelegsversand zu einem Beleg
            if (!beleg.Positionen.Any(b => b.UserProperties.Contains("USER_Versand")))
                return;
            // Both user fields must exist on the positions, otherwise indexing them below would
            // fail.
            if (!beleg.Positionen.Any(b => b.UserProperties.Contains("USER_Spedition")))
                return;

            // Positionen stempeln
            foreach (var positionUserProperties in beleg.Positionen.Where(b => !string.IsNullOrWhiteSpace(ConversionHelper.ToString(b.UserProperties["USER_Versand"].Value))).Select(b => b.UserProperties))
            {
                // Only positions with their own shipping method are considered, and a carrier
                // already present is never overwritten.
                if (!string.IsNullOrWhiteSpace(ConversionHelper.ToString(positionUserProperties["USER_Spedition"].Value)))
                    continue;

                var posVersender = VersandartData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id,
                    ConversionHelper.ToString(positionUserProperties["USER_Versand"].Value));

                // A missing carrier skips only this position; later positions are still stamped.
                if (posVersender == null || string.IsNullOrWhiteSpace(posVersender.Versender))
                    continue;

                positionUserProperties["USER_Spedition"].Value = posVersender.Versender;
            }
        }

        /// <summary>
        /// Liefert die unter Abf BelegPosition mit Hilfe der BelegPosID
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="belPosId"></param>
        /// <param name="erfassungsart"></param>
        /// <returns></returns>
        public static TelrirelBelegPosition GetAbfBelegPosition(Mandant mandant, int belPosId, Erfassungsart erfassungsart)
        {
            // Purchase positions are read from the EK tables, every other entry type from the VK
            // tables.
            var belegTable = erfassungsart == Erfassungsart.Einkauf ? "EK" : "VK";

            // The table name is built from a fixed two-value choice; the IDs go in as parameters.
            // Reads are uncommitted so rows of open transactions are seen.
            var getAbfBelegPositionSql = $@"select bp.BelID, bp.VorPosID, b.Belegjahr, b.Belegnummer
                                            FROM ELBELOR{belegTable}BelegePositionen bp with(readuncommitted) inner join ELBELOR{belegTable}Belege b with(readuncommitted) on b.Mandant = bp.Mandant and b.BelID = bp.BelId
                                            where bp.Mandant = @Mandant and bp.BelPosID = @belPosId";

            return mandant.MainDevice.QueryFirstOrDefault<TelrirelBelegPosition>(getAbfBelegPositionSql, new
            {
                Mandant = mandant.Id,
                belPosId
            });
        }
    }
}
