using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    /// <summary>
    /// Setzt Palettenreferenzen auf Positionen im Packmittelmanager bzw. StID laut Versandeinheit
    /// </summary>
    public class PalettenInitializer : IPreBuilder
    {
        /// <summary>
        /// Requires a builder implementing IMdeBuildEnginePaletten and throws ArgumentException
        /// otherwise; does nothing when no PalettenManager has been set up, so
        /// PalettenManagerInitializer must run first.
        /// </summary>
        public void Process(MdeBuildBase mdeBuilder)
        {
            //Nur MdeBelege in denen Paletten vorhanden sind
            IMdeBuildEnginePaletten mdeEngine = mdeBuilder as IMdeBuildEnginePaletten;
            if (mdeEngine == null)
                throw new ArgumentException(string.Format(Properties.Resources.ErrorArgumentInterfaceNotImlemented, "IMdeBuildEnginePaletten"));

            if (mdeEngine.PalettenManager == null) return;

            // Covers every pallet reference of all flattened positions; references without
            // Versandeinheit or Belegjahr greater than zero are left untouched.
            foreach (MdeBelegPositionReferenzPal refPal in mdeBuilder.VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen.SelectMany(r => r.Paletten)))
            {
                //initialisiere Paletteninhalten
                if (refPal.Versandeinheit > 0 && refPal.Belegjahr > 0)
                {
                    //initialisiere Palettenreferenz anhand von StID
                    InitPalettenPosStId(refPal, mdeEngine);
                    //hole Paletteninhalt im Packmittelmanager anhand von StID
                    if (refPal.StID > 0)
                    {
                        // A StID that is set but not found on the Versandeinheit aborts the whole
                        // document with an OfficeLineException instead of falling back to the
                        // pallet alone.
                        PalettePosItem palettenPos =
                            mdeEngine.PalettenManager.GetPalettePos(refPal.Versandeinheit, refPal.Belegjahr, refPal.StID) //hole Palette anhand von StID
                            ?? throw new OfficeLineException(OfficeLineException.ArtError.PmPalettePositionNichtVorhanden, 
                                $"StID {refPal.StID} nicht auf Versandeinheit {refPal.Versandeinheit} nicht vorhanden.");
                        // The StID is resolved first by InitPalettenPosStId, so a reference
                        // scanned without StID can still be bound to a single pallet line here.
                        refPal.SetPalettePosition(palettenPos, mdeEngine.PalettenManager);
                    }
                    //falls keine StID gesetzt, dann nur Palette abrufen
                    else
                        refPal.SetPalette(mdeEngine.PalettenManager.GetPalette(refPal.Versandeinheit, refPal.Belegjahr), mdeEngine.PalettenManager);

                    // Runs after the pallet or pallet line is bound, because the batch is read
                    // from the pallet master data and not from the bound line.
                    InitPalettenPosCharge(refPal, mdeEngine);

                    //bereit Paletteninhalte im Packmittelmanager ggf. als AddInProcess vor
                    RegisterVaterInProcess(mdeEngine.PalettenManager, refPal.GescanntMitVersandeinheit, refPal.GescanntMitBelegJahr, refPal.Palette());
                }
            }
        }

        /// <summary>
        /// Setze Vaterpaletten in Prozess, damit diese nicht versehentlich gelöscht werden, falls Sie nicht gefüllt ist.
        /// </summary>
        /// <param name="gescanntMitNve">Nummer auf die gescannt wurde.</param>
        /// <param name="gescanntMitBelegJahr">BelegJahr auf das gescannt wurde</param>
        /// <param name="pal">Palette, die in Prozess aufgenommen werden soll.</param>
        private void RegisterVaterInProcess(PalettenManager palManager, long? gescanntMitNve, short? gescanntMitBelegJahr, PaletteItem pal)
        {
            //da auf Versandeinheit gescannt wird, brauchen Input-Paletten nicht aufgelöst werden
            if (gescanntMitNve.GetValueOrDefault() == 0)
                return;

            //checke Vaterpalette
            if (!pal.VaterVersandeinheit.HasValue)
                return; //keine Vaterpalette zum auflösen vorhanden

            // Key of the pallet scanned onto; the recursion up the parent chain stops once this
            // pallet has been registered.
            string key = PaletteItem.GetCollectionKey(gescanntMitNve.GetValueOrDefault(), gescanntMitBelegJahr.GetValueOrDefault());

            // Looks up the parent pallet; the result is used without a null check, so the parent
            // must be known to the manager.
            PaletteItem pal2 = palManager.GetPalette(pal.VaterVersandeinheit.GetValueOrDefault(), pal.VaterBelegjahr.GetValueOrDefault());

            //aufgesetzte Palette
            palManager.AddVaterPaletteInProcess(pal2.CollectionKey);

            //wiederhole über gesamte Hierarchie hoch (rekursiv)
            if (pal2.CollectionKey != key) RegisterVaterInProcess(palManager, gescanntMitNve, gescanntMitBelegJahr, pal2); 
        }

        /// <summary>
        /// Suche StID in vorgeholter Palette;
        /// </summary>
        /// <param name="refPal">Palettenreferenz aus MdeBeleg.</param>
        /// <param name="mdeBuildPal">Builder mit Packmittelmanager und vorbereitetem Beleg.</param>
        private void InitPalettenPosStId(MdeBelegPositionReferenzPal refPal, IMdeBuildEnginePaletten mdeBuildPal)
        {
            // An existing StID is kept; only references without a StID are matched by article and
            // variant.
            if (refPal.StID != 0) return;

            //muss hier, da auf die MdePos zugegriffen wird; refPal enthält nur MdeBelPosID und nicht, wie sonst üblich direkt die MdePosition
            MdeBelegPosition mdePos = mdeBuildPal.VorbereiteterBeleg.PositionenFlattern().FirstOrDefault
                                      (m => m.MachineID == refPal.MachineID && m.MdeBelID == refPal.MdeBelID && m.SessionID == refPal.SessionID && m.MdeBelPosID == refPal.MdeBelPosID);

            //wenn MdePos vorhanden & typ komm-pos auf normale Lagerplatz (was auch immer diese ist) dann suche in Palettenmanager
            if (mdePos != null && (mdePos.PosType == MdePositionsType.LagerOut || (int) mdePos.PosType == 3001))
            {
                //suche BelegReferenzPal-Palette im PackmittelManager
                PaletteItem pal = mdeBuildPal.PalettenManager.GetPaletteStamm(refPal.Versandeinheit, refPal.Belegjahr);
                // Without master data for the pallet the StID stays 0 and the caller falls back to
                // the pallet without a line.
                if(pal == null) return;

                //suche auf artikelnummer und auspraegung -> KEINE Chargen
                PalettePosItem palPos = pal.Positionen.FirstOrDefault(pp => pp.Artikelnummer == mdePos.Artikelnummer && pp.AuspraegungID.GetValueOrDefault() == mdePos.AuspraegungID);

                //update
                if (palPos != null) refPal.StID = palPos.StID;
            }

        }

        /// <summary>
        /// Suche Charge in vorgeholter Palette;
        /// Hintergrund: Charge von StID, gibt es in abaPalette nur in Stamm; nicht aber in abaPaletteShort_IKD wo die aktuell der StID -> Charge zuordnung steht.
        /// </summary>
        /// <param name="refPal">Palettenreferenz aus MdeBeleg.</param>
        /// <param name="mdeBuildPal">Builder mit Packmittelmanager und vorbereitetem Beleg.</param>
        private void InitPalettenPosCharge(MdeBelegPositionReferenzPal refPal, IMdeBuildEnginePaletten mdeBuildPal)
        {
            //muss hier, da auf die MdePos zugegriffen wird; refPal enthält nur MdeBelPosID und nicht, wie sonst üblich direkt die MdePosition
            MdeBelegPosition mdePos = mdeBuildPal.VorbereiteterBeleg.PositionenFlattern().FirstOrDefault
                                      (m => m.MachineID == refPal.MachineID && m.MdeBelID == refPal.MdeBelID && m.SessionID == refPal.SessionID && m.MdeBelPosID == refPal.MdeBelPosID);

            //wenn MdePos vorhanden & typ komm-pos auf normale Lagerplatz (was auch immerdiese ist) und Chargenpflicht vorhanden dann suche in Palettenmanager und suche Chargen
            if (mdePos == null || (mdePos.PosType != MdePositionsType.LagerOut && (int) mdePos.PosType != 3001) || mdePos.Chargenpflicht.GetValueOrDefault() == 0) return;

            //suche BelegReferenzPal-Palette im PackmittelManager
            PaletteItem pal = mdeBuildPal.PalettenManager.GetPaletteStamm(refPal.Versandeinheit, refPal.Belegjahr);
            if (pal == null) return;

            //suche auf artikelnummer und auspraegung -> KEINE Chargen
            PalettePosItem palPos = pal.Positionen.FirstOrDefault(pp => pp.Artikelnummer == mdePos.Artikelnummer && pp.AuspraegungID.GetValueOrDefault() == mdePos.AuspraegungID);
            // The first batch of the matched line is used, so this is only unambiguous when the
            // pallet line carries a single batch.
            if (palPos == null || !palPos.Chargen.Any()) return;

            // Only batch references with an empty batch and a nonzero quantity are filled; batches
            // already given on the device are kept.
            IEnumerable<MdeBelegPositionReferenzCh> chargen = mdePos.Referenzen.SelectMany(b => b.Chargen);

            //Ersetze mit eindeutiger Charge (falls Charge nicht bereits angeben wurde)
            foreach (MdeBelegPositionReferenzCh ch in chargen.Where(b => Renlarex.Core.Tools.ConversionHelper.ToString(b.Charge) == "" && b.Menge.GetValueOrDefault() != 0))
                ch.Charge = palPos.Chargen[0].Charge;
        }
    }
}
