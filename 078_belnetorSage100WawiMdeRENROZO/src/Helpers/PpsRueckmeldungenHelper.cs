/*
 * Production feedback helpers. One collects the feedback entries to delete for scanned pallets,
 * first letting the PalettenManager extract every pallet position reference they hold. The other
 * turns a feedback of type 7 into a negative entry through direct SQL updates on the feedback, its
 * stock postings and the order position progress.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Helpers
{
    public static class PpsRueckmeldungenHelper
    {
        /// <summary>
        /// Pallets without a master are skipped. The value passed as belegJahr is the master's
        /// ProdAuftragNr, or 0 when that is null. A null or empty batch list adds nothing. Each
        /// feedback found has every pallet position extracted, with its LagerplatzHandle passed for
        /// both places, and is flagged before it is added to the container.
        /// </summary>
        public static RueckmeldungenContainerToDelete PrepareRueckmeldungen2Delete(Mandant mandant, PalettenManager palettenManager, IEnumerable<MdeBelegPositionReferenz> referenzen)
        {
            var containerRuecksagen = new RueckmeldungenContainerToDelete();

            foreach (MdeBelegPositionReferenz mdeReferenz in referenzen)
            {
                foreach (MdeBelegPositionReferenzPal antok in mdeReferenz.Paletten)
                {
                    PaletteItem palStamm = antok.Palette();
                    if (palStamm == null) continue;

                    int belegJahr = palStamm.ProdAuftragNr ?? 0;

                    List<int> batchIds = PalettenDataPps.GetBatchIds(mandant, belegJahr, palStamm.Versandeinheit, palStamm.Belegjahr);
                    if (batchIds?.Count > 0)
                    {
                        List<Rueckmeldung> rms = RueckmeldungProvider.GetRueckmeldungenByBatchId(mandant, batchIds.ToArray());
                        foreach (var rueckmeldung in rms)
                        {
                            PaletteItemCollection paletten = PalettenDataPps.GetPaletten(mandant, rueckmeldung);
                            foreach (PalettePosItem palPos in paletten.SelectMany(p => p.Positionen))
                            {
                                palettenManager.ExtractPosReferenceFromPpsRm(palPos.ToPalPosReference(), rueckmeldung, rueckmeldung.LagerplatzHandle, rueckmeldung.LagerplatzHandle);
                            }
                            rueckmeldung.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
                        }

                        containerRuecksagen.AddRange(rms);
                    }
                }
            }

            return containerRuecksagen;
        }


        public static void SwitchRueckmeldungVerschnittToMaterialNegative(Mandant mandant, Rueckmeldung rueckmeldung, int belPosId)
        {
            // A null feedback, or any type other than 7, leaves the data unchanged.
            if (rueckmeldung is null) return;
            if (rueckmeldung.RueckmeldungTyp != 7) return;

            // Sets Typ to 2, links BelPosID, negates quantities and the total price, clears
            // IstManuell, and negates the feedback's batch and storage rows.
            string sql = "update ELBELORPpsRueckmeldungen " +
                         "set Typ = 2, BelPosID = @belPosId, Menge = Menge * -1, MengeGut = MengeGut * -1, IstGesamtpreis = IstGesamtpreis * -1, IstManuell = 0 " +
                         "where Mandant = @Mandant and RueckmeldungID = @RueckmeldungsHandle; " +
                         "update ELBELORPpsRueckmeldungenChargen " +
                         "set Menge = Menge * -1 " +
                         "where Mandant = @Mandant and RueckmeldungID = @RueckmeldungsHandle; " +
                         "update ELBELORPpsRueckmeldungenLager " +
                         "set Menge = Menge * -1 " +
                         "where Mandant = @Mandant and RueckmeldungID = @RueckmeldungsHandle;";

            mandant.MainDevice.Execute(sql, new { Mandant = (short)mandant.Id, RueckmeldungsHandle = rueckmeldung.RueckmeldungsHandle, belPosId });

            // Stock postings reached through the feedback's storage rows become outgoing: the
            // origin takes the old target, and the target becomes 0. Example: MengeLager 5 into
            // ZielLPKennung 12 becomes -5 from HerkunftsLPKennung 12. Their batch rows are negated
            // too.
            sql = "update lb " +
                  "set lb.Bewegungsart = 'EF', lb.Bestandswirkung = -1, lb.MengeBasis = lb.MengeBasis * -1, lb.MengeLager = lb.MengeLager * -1, lb.Einstandspreis = lb.Einstandspreis * -1, lb.HerkunftsLPKennung = lb.ZielLPKennung, lb.ZielLPKennung = 0 " +
                  "from ELBELORLagerplatzbuchungen lb " +
                  "inner join ELBELORPpsRueckmeldungenLager rl on rl.Mandant = lb.Mandant and rl.LagerbuchungID = lb.BuchungsID " +
                  "where lb.Mandant = @Mandant and rl.RueckmeldungID = @RueckmeldungsHandle; " +
                  "update lbc " +
                  "set lbc.Menge = lbc.Menge * -1 " +
                  "from ELBELORLagerplatzbuchungenChargen lbc " +
                  "inner join ELBELORLagerplatzbuchungen lb on lb.Mandant = lbc.Mandant and lb.BuchungsID = lbc.BuchungsID " +
                  "inner join ELBELORPpsRueckmeldungenLager rl on rl.Mandant = lb.Mandant and rl.LagerbuchungID = lb.BuchungsID " +
                  "where lb.Mandant = @Mandant and rl.RueckmeldungID = @RueckmeldungsHandle;";

            mandant.MainDevice.Execute(sql, new { Mandant = (short)mandant.Id, RueckmeldungsHandle = rueckmeldung.RueckmeldungsHandle });

            // The HAVING clause empties the sum when the total is negative, so isnull stores 0.
            // Example: 10 and -4 give 6, while 3 and -5 give 0.
            if (belPosId > 0)
            {
                string sqlUpdateFortschritt =
                    "update fbp " +
                    "set IstMenge = isnull((select sum(r.Menge) from ELBELORPpsRueckmeldungen r where r.Mandant = fbp.Mandant and r.BelPosID = fbp.BelPosID having sum(r.Menge) >= 0), 0) " +
                    "from ELBELORPpsFaBelegePositionen fbp " +
                    "where fbp.Mandant = @Mandant and fbp.BelPosID = @belPosId;";

                mandant.MainDevice.Execute(sqlUpdateFortschritt, new { Mandant = (short)mandant.Id, RueckmeldungsHandle = rueckmeldung.RueckmeldungsHandle, belPosId });
            }
        }
    }
}
