using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common.Devices;
using System.Linq;
using belnetor.Mde;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Mde
{
    /// <summary>
    /// Dient zur Prüfung ob Aufträge/Angebote/Ausschreibungsaufträge Zuschläge enthalten oder nicht.
    /// </summary>
    public static class AbfBelegeZuschlaegeHelper
    {
        /// <summary>
        /// Reads the document's obligatory surcharges, except where the surcharges are kept per process (sales setting
        /// ZuschlaegeProVorgangVK = Vorgang) and a document of the process already has one.
        /// </summary>
        public static void InitZuschlaege(Mandant man, Beleg beleg)
        {
            var mode = (ZuschlagMode)ConversionHelper.ToInt16(man.PropertyManager.GetValue((int)ManPropMde.ZuschlaegeProVorgangVK));
            if (mode == ZuschlagMode.Vorgang && beleg.VorgangsHandle > 0 && VorgangHasZuschlaege(man, beleg)) return;
            beleg.ReadObligatorischeZuschlaege();
        }

        /// <summary>
        /// eaKAufErfassung reads KHKEKBelegeZuschlaege, every other type KHKVKBelegeZuschlaege; the
        /// table name comes only from these two literals. True when any of the documents has a
        /// surcharge row.
        /// </summary>
        private static bool ZuschlagExists(Mandant man, Erfassungsart erfassungsart, int[] belIds)
        {
            var tableName = erfassungsart == Erfassungsart.eaKAufErfassung ? "KHKEKBelegeZuschlaege" : "KHKVKBelegeZuschlaege";
            string sql = $"select 1 from {tableName} with (readuncommitted) where Mandant = @manId and BelID in @belIds";

            return GenericDeviceDapper.ExecuteScalar<bool>(man.MainDevice, sql, new { manId = man.Id, belIds = belIds });
        }

        /// <summary>
        /// Checks every document of the transaction, not just the given one, using the given
        /// document's capture type to pick the table.
        /// </summary>
        private static bool VorgangHasZuschlaege(Mandant man, Beleg beleg)
        {
            int[] belIds = TelrirelVorgangData.GetBelege(man, beleg.VorgangsHandle, beleg.Erfassungsart, beleg.Kennzeichen).ToArray();
            return ZuschlagExists(man, beleg.Erfassungsart, belIds);
        }
    }
}
