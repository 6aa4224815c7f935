/*
 * Links references of a prepared sales or purchase document to their originating positions when
 * the document type's online mode is 1. Process stores the builder, then handles each position
 * with non-zero quantity. Every reference that has a VorPosID but no ReferenzBelID gets the
 * document id, formatted document number, VK or EK type and position id. Lookups go through
 * BuildAbfData.GetBestellBeleg and are cached per instance by VorPosID.
 */
using Renlarex.Core.Data;
using System.Linq;
using System.Collections.Generic;

using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Mde;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    public class OnlineAbfBelegInitializer : IPreBuilder
    {
        /// <summary>
        /// Holds successful lookups only. A null result or BelId 0 is not stored, so the next
        /// reference with that id queries again.
        /// </summary>
        private Dictionary<int, TelrirelBelegPosition> ReferenzBelege { get; } = new Dictionary<int, TelrirelBelegPosition>();

        private MdeBuildBase MdeBuilder { get; set; }

        public void Process(MdeBuildBase mdeBuilder)
        {
            MdeBuilder = mdeBuilder;

            if (!OnlineAbfBeleg())
                return;

            MdeBuilder.VorbereiteterBeleg.Positionen.Where(p => p.Menge != 0).ForEach(b => SetReferenzBeleg(b, mdeBuilder.MdeBelegart.IstVKBeleg));
        }

        private void SetReferenzBeleg(MdeBelegPosition mdePos, bool vk)
        {
            // The position is skipped unless at least one reference still needs linking. When one
            // does, all references are passed on and each is checked again individually.
            if (!mdePos.Referenzen.Exists(b => b.VorPosID > 0 && b.ReferenzBelID.GetValueOrDefault() == 0))
                return;

            mdePos.Referenzen.ForEach(b => SetReferenzBeleg(b, vk));
        }

        private void SetReferenzBeleg(MdeBelegPositionReferenz posRef, bool vk)
        {
            if (posRef.VorPosID.GetValueOrDefault() == 0)
                return;

            if (posRef.ReferenzBelID.GetValueOrDefault() != 0)
                return;

            TelrirelBelegPosition belegItem = GetBelegItem(posRef.VorPosID.GetValueOrDefault(), vk);

            if (belegItem == null)
                return;

            var methods = new WawiMethods(MdeBuilder.Mandant.MainDevice, MdeBuilder.Mandant.Id, MdeBuilder.Mandant.PropertyManager);
            // Year and number are copied into locals because FormatBelegnummer takes them by ref,
            // which leaves the cached item's values unchanged.
            short year = belegItem.Belegjahr;
            int belNr = belegItem.Belegnummer;

            posRef.ReferenzBelID       = belegItem.BelId;
            posRef.Referenznummer      = methods.FormatBelegnummer(ref year, ref belNr);
            posRef.ReferenzTyp         = vk ? "VK" : "EK";
            posRef.ReferenzBelPosID    = belegItem.BelPosId;
        }

        private TelrirelBelegPosition GetBelegItem(int vorPosId, bool vk)
        {
            if (ReferenzBelege.ContainsKey(vorPosId))
                return ReferenzBelege[vorPosId];

            // Sales documents look up Auftrag positions; all others look up Bestellung positions.
            Erfassungsart erfassungsart = vk ? Erfassungsart.Auftrag : Erfassungsart.Bestellung;
            TelrirelBelegPosition result = BuildAbfData.GetBestellBeleg(MdeBuilder.Mandant, vorPosId, erfassungsart);

            if (result == null || result.BelId == 0)
                return null;

            ReferenzBelege.Add(vorPosId, result);
            return ReferenzBelege[vorPosId];
        }

        /// <summary>
        /// Only mode 1 enables linking. The pipeline adds this step for any non-zero mode, so other
        /// values make it do nothing.
        /// </summary>
        private bool OnlineAbfBeleg()
        {
            if (MdeBuilder.MdeBelegart.OnlineAbfBelegModus != 1)
                return false;

            return true;
        }
    }
}
