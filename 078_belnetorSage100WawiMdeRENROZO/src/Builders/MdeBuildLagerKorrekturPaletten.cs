/*
 * Imports stock corrections and links each pallet position to the stock bookings that the base
 * builds. The prepare hooks cover scanned pallets on a booking, extra removal bookings for pallets
 * still in stock, manual changes to pallet master quantities, and the spread of a removal booking
 * over the pallets held at the origin place. Prepared passes the batches and serial numbers to
 * insert to PalettenManager and then updates the user fields. Executing gets the stock job, runs
 * the correction bookings dated on the document date, runs the base booking and then the pallet
 * manager, and records every collected booking in the pallet stock data.
 */
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
    /// <summary>
    ///     Represents an engine for mde lagerkorrektur imports
    /// </summary>
    public class MdeBuildLagerKorrekturPaletten : MdeBuildLagerKorrektur, IMdeBuildEnginePaletten
    {
        public PalettenManager PalettenManager { get; set; }

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
            // Uses the pallet prebuilder pipeline for this document type in place of the one the
            // base set.
            PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);

        }

        protected override void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, LagerplatzBuchungContainer buchung)
        {
            // For each pallet the quantity comes from the reference at the parent storage place,
            // and the pallet reference is linked to the booking from the origin place to the
            // target place.
            foreach (var palMde in referenz.Paletten)
            {
                PalettePosItem pal = palMde.PalettePosition();

                pal.SetMenge(referenz.ToMengePositionItem(referenz.Parent.LagerPlatzID));

                PaletteBewegung pb = PalettenManager.AddPalPosReference2Lagerbuchung(
                    pal.ToPalPosReference(),
                    buchung,
                    referenz.Parent.HerkunftsLPKennung,
                    referenz.Parent.LagerPlatzID,
                    !palMde.GescanntMitVersandeinheit.HasValue);

                // The returned movement is stored on the scanned pallet.
                palMde.SetPaletteBewegung(pb);

                // Sets the short-valued flag to -1 on the booking once for each pallet; a
                // reference without pallets leaves it unset.
                buchung.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
            }
        }

        protected override void PreparePalettenBestandEntnahme(MdeBelegPosition mdePos)
        {
            foreach (var posRef in mdePos.Referenzen)
            {
                foreach (var palMde in posRef.Paletten)
                {
                    PalettePosItem op = PalettenManager.GetPalettePos(palMde.Versandeinheit, palMde.Belegjahr, palMde.StID);
                    // Only pallets still in stock get a removal booking. Its quantity is the
                    // pallet line's current quantity, and it is booked at the pallet's own place.
                    if (op.ParentPalette.IstInBestand)
                    {
                        MengePositionItem menge = op.ToMengePosition();
                        LagerplatzBuchungContainer lb =
                            LagerbuchungProvider.CreateLagerbuchung(Mandant, BewegungsartEntnahme, mdePos.ArtikelItem, mdePos.ArtikelVariantenItem, menge, op.ParentPalette.LagerplatzID.GetValueOrDefault(), IsNullMengeAllowed);
                        // Only the day of the document date is kept, and the time is dropped.
                        lb.Bewegungsdatum = mdePos.Parent.Belegdatum.GetValueOrDefault().Date;
                        Lagerbuchungen.Add(lb);

                        // The origin and target place are both the pallet's current place.
                        PalettenManager.AddPalPosReference2Lagerbuchung(
                            op.ToPalPosReference(),
                            lb,
                            op.ParentPalette.LagerplatzID.GetValueOrDefault(),
                            op.ParentPalette.LagerplatzID.GetValueOrDefault(),
                            false);

                        lb.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
                    }
                }
            }
        }

        protected override void PreparePalettenAendern(MdeBelegPosition mdePos)
        {
            foreach (var posRef in mdePos.Referenzen)
            {
                foreach (var palMde in posRef.Paletten)
                {
                    PalettePosItem op = PalettenManager.GetPalettePos(palMde.Versandeinheit, palMde.Belegjahr, palMde.StID);
                    // Replaces the pallet line's master quantity with the reference quantity at
                    // the pallet's place; if the pallet has no place, the default value is used.
                    MengePositionItem menge = posRef.ToMengePositionItem(op.ParentPalette.LagerplatzID.GetValueOrDefault());
                    op.SetMenge(menge);
                    PalettenManager.ChangeManuellPalettePosStamm(op);
                }
            }
        }

        protected override void PrepareLagerplatzBuchungEntnahmePaletten(LagerplatzBuchungContainer buchung)
        {
            // Loads the pallet stock of the booking's article and variant at the booking's origin
            // place only.
            var paletten = PalettenDataLager.GetBestand(Mandant,
                buchung.Artikelnummer,
                buchung.AuspraegungsHandle,
                new int[] { buchung.HerkunftsLagerplatz.PlatzHandle },
                null);

            // pro Palette wird immer nur eine Lagerbuchung erzeugt ...
            foreach (var key in paletten)
            {
                // Takes the first line on each pallet that matches the article and the variant;
                // First throws if a pallet holds no such line.
                PalettePosItem pal = PalettenManager.GetPalette(key.Versandeinheit, key.Belegjahr)
                    .Positionen.First(pos => pos.Artikelnummer == buchung.Artikelnummer && pos.AuspraegungID == buchung.AuspraegungsHandle);

                // Ggf. kann es dazu kommen das die Palettenmenge 0 ist. Dann wird keine Lagerbuchung erzeugt
                if (pal.MengeBasis != 0M)
                {
                    PalettenManager.AddPalPosReference2Lagerbuchung(
                        pal.ToPalPosReference(),
                        buchung,
                        pal.ParentPalette.LagerplatzID.GetValueOrDefault(),
                        pal.ParentPalette.LagerplatzID.GetValueOrDefault(),
                        false);

                    // The flag is set only for pallets whose quantity is not zero.
                    buchung.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
                }
            }
        }

        protected override void Prepared()
        {
            // Must run before Executing, because the pallet manager needs the batches and serial
            // numbers that are to be created.
            PalettenManager.Prepare(ChargenToInsertIfNotExists.Values, SeriennummernToInsertIfNotExists.Values);
            PalettenHelper.UpdatePalettenUserFields(VorbereiteterBeleg, PalettenManager);
        }

        protected override void Executing()
        {
            // LagerJob is assigned before the correction bookings run, because they use the same
            // job.
            LagerJob = GetLagerJob();
            PalettenManager.LagerJobKorrekturbuchungen = LagerJob;
            PalettenManager.SetBewegungsdatumKorrekturLagerbuchungen(VorbereiteterBeleg.Belegdatum.GetValueOrDefault());

            // Correction bookings run before the base booking, and pallet movements run after it.
            PalettenManager.ExecuteKorrekturLagerbuchungen();
            base.Executing();
            PalettenManager.Execute();

            // Every collected booking is written to the pallet stock data, including the removal
            // bookings added during preparation.
            Lagerbuchungen.ForEach(b => PalettenDataLager.Insert(Mandant, b));
        }

        protected override void Printing()
        {
            base.Printing();
            PalettenPrintEngine.PalettenPrint(Mandant, this);
        }
    }
}
