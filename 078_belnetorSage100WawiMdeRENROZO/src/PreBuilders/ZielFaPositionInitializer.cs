/*
 * Fills in missing production-order references on article and PPS-article positions whose
 * reference type is "FA" or blank. A reference ID that is null or not positive is first taken from
 * the document's order ID. Only if that also leaves it missing are the reference's pallets
 * consulted for the order number and the target order position, after which the type is set to
 * "FA".
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    public class ZielFaPositionInitializer : IPreBuilder
    {
        public void Process(MdeBuildBase mdeBuilder)
        {
            if (mdeBuilder is not IMdeBuildEnginePaletten)
                throw new ArgumentException(string.Format(Resources.ErrorArgumentInterfaceNotImlemented, nameof(IMdeBuildEnginePaletten)));
            foreach (var posRef in mdeBuilder.VorbereiteterBeleg
                         .PositionenFlattern()
                         .Where(p => p.PosType == MdePositionsType.Artikel ||
                                     (int)p.PosType == (int)MdePositionsType.PpsArtikel)
                         .SelectMany(p => p.Referenzen)
                         .Where(r => r.ReferenzTyp == "FA" || string.IsNullOrWhiteSpace(r.ReferenzTyp)))
            {
                if (posRef.ReferenzBelID == null || posRef.ReferenzBelID <= 0)
                    posRef.ReferenzBelID = mdeBuilder.VorbereiteterBeleg.FaBelID;
                if (posRef.ReferenzBelID == null || posRef.ReferenzBelID <= 0)
                    foreach (var palpos in posRef.Paletten.Where(p => p.PalettePosition() != null))
                    {
                        if (posRef.ReferenzBelID == null || posRef.ReferenzBelID <= 0)
                            posRef.ReferenzBelID = palpos.Palette().ProdAuftragNr.GetValueOrDefault();
                        // The target position is filled only on this pallet path, so a reference
                        // that got its ID from the document keeps its existing position ID.
                        if (!(posRef.ReferenzBelPosID > 0))
                            posRef.ReferenzBelPosID = palpos.PalettePosition().ZielFaBelPosID.GetValueOrDefault();
                        if (posRef.ReferenzBelID > 0 && string.IsNullOrWhiteSpace(posRef.ReferenzTyp))
                            posRef.ReferenzTyp = "FA";
                    }
            }
        }
    }
}
