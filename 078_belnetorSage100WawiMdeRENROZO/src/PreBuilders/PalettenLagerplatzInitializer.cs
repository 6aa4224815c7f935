using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    /// <summary>
    /// Setzt auf MdeBelegPosition die Originallagerplätze der Palettennachladungen (bei nicht-verteilten Palette), als Herkunftslagerplatz.
    /// </summary>
    public class PalettenLagerplatzInitializer : IPreBuilder
    {
        /// <summary>
        /// Dictionary bei neuen Paletten (in MDE erfasst): [Palettenkennung, LagerplatzID]
        /// </summary>
        private readonly Dictionary<string, int> _zielLps = new Dictionary<string, int>();

        /// <summary>
        /// Same precondition as the other pre-builders: a builder with IMdeBuildEnginePaletten, and
        /// no work without a PalettenManager.
        /// </summary>
        public void Process(MdeBuildBase mdeBuilder)
        {
            IMdeBuildEnginePaletten mdeEngine = mdeBuilder as IMdeBuildEnginePaletten;
            if (mdeEngine == null)
                throw new ArgumentException(string.Format(Resources.ErrorArgumentInterfaceNotImlemented, "IMdeBuildEnginePaletten"));

            if (mdeEngine.PalettenManager == null) return;

            //initialisiere 
            //  Mapping Pos<->VaterPal und wenn "Alte"-Palette
            //  Dictionary<CollectionKey, LagerplatzID>
            FillVaterPalettenLagerPlatz(mdeBuilder);
            // Must run before the loop below, since TryInitLagerPlatzIdFromVater reads the target
            // bins collected into _zielLps.
            FillVaterPalettenZielLagerPlaetze(mdeBuilder);
            
            //hole paletteninhalt & ersetze lagerplatz
            foreach (MdeBelegPosition pos in mdeBuilder.VorbereiteterBeleg.PositionenFlattern())
            {
                //pal ist INPUT pal
                foreach (MdeBelegPositionReferenzPal refPal in pos.Referenzen.SelectMany(r => r.Paletten)
                                                                  .Where(b=>b.Palette()!=null))
                {
                    // Bin of the input pallet; references whose pallet has no bin are skipped and
                    // leave the position unchanged.
                    int lpKennung = refPal.Palette().LagerplatzID.GetValueOrDefault();

                    // A position with several pallet references ends with the bin of the last
                    // reference that has a nonzero bin.
                    if(lpKennung == 0)
                        continue;

                    //HerkunftsLagerplz nur bei Eingangspositionen sinnvoll; kann bei NV-XY nicht angegeben werden
                    pos.HerkunftsLPKennung = lpKennung;

                    //wenn LagerPlatz 0 ist, dann versuche den Lagerplatz aus der abschließenden Zielpalette zu setzen
                    //wenn LagerplatzZuweisung Spezifikation ist, dann muss dieser komplett überschrieben werden, 
                    //ausnahme -> Wenn in mde hinterlegtem Belegtyp, im befehl (parameter=Lagerplatz) speziell angegeben ist, ersetze diese hingegen nicht.
                    if (pos.LagerPlatzID == 0 || mdeBuilder.MdeBelegart.Bestandswirkung == -1)
                    {
                        pos.LagerPlatzID = 0;
                        TryInitLagerPlatzIdFromVater(pos, refPal);
                    }

                    //wenn keiner besseren LP Zuweisung vorhanden sind, wird einfach auf den ursprünglichen Lagerplatz zugewiesen
                    if(pos.LagerPlatzID == 0)  
                        pos.LagerPlatzID = lpKennung;
                }
            }
        }

        /// <summary>
        /// For goods receipt positions without a bin, takes the bin of the position whose pallet
        /// was scanned onto the same Versandeinheit and Belegjahr.
        /// </summary>
        private static void FillVaterPalettenLagerPlatz(MdeBuildBase mdeBuilder)
        {
            IEnumerable<MdeBelegPositionReferenz> vaterRef = mdeBuilder.VorbereiteterBeleg.Positionen.SelectMany(b => b.Referenzen);
            // Only top-level positions are searched here, unlike the flattened positions used in
            // Process.
            if(!vaterRef.Any()) return;

            //handelbleibende von Eingang 
            foreach (MdeBelegPosition eingangsPos in mdeBuilder.VorbereiteterBeleg.Positionen.Where(b => b.PosType == MdePositionsType.Wareneingang && b.LagerPlatzID == 0))
            {
                //suche nicht aufgesetzte Palette [0] refs bei PosType==Wareneingang passen noch
                MdeBelegPositionReferenzPal refPal = eingangsPos.Referenzen[0].Paletten.FirstOrDefault(b => b.GescanntMitVersandeinheit != null);
                // Looks only at the first reference of the position, and only at pallets that were
                // scanned onto another pallet.
                if(refPal == null)continue;

                //palettenZuweisung finden
                MdeBelegPositionReferenzPal refSubPal=vaterRef.SelectMany(b=>b.Paletten)
                    .FirstOrDefault(b => b.MdeBelPosID != refPal.MdeBelPosID && b.GescanntMitVersandeinheit == refPal.GescanntMitVersandeinheit && b.GescanntMitBelegJahr == refPal.GescanntMitBelegJahr);
                if(refSubPal == null)continue;

                //Unterpalette-Position finden
                eingangsPos.LagerPlatzID = vaterRef.FirstOrDefault(b => b.MdeBelPosID == refSubPal.MdeBelPosID).Parent.LagerPlatzID;
            }
        }

        /// <summary>
        /// Records the bin of every pallet not scanned onto another pallet, keyed by CollectionKey;
        /// the first position seen wins for duplicate keys.
        /// </summary>
        private void FillVaterPalettenZielLagerPlaetze(MdeBuildBase mdeBuilder)
        {
            foreach (MdeBelegPosition pos in mdeBuilder.VorbereiteterBeleg.Positionen)
                foreach (MdeBelegPositionReferenzPal pal in pos.Referenzen.SelectMany(r => r.Paletten).Where(p => p.GescanntMitVersandeinheit == null))
                {
                    PaletteItem mdepaletteItem = pal.Palette();
                    if(mdepaletteItem==null)continue;

                    string key = mdepaletteItem.CollectionKey;
                    // _zielLps is an instance field that is never cleared, so keys from an earlier
                    // Process call on the same instance stay in effect.
                    if(_zielLps.ContainsKey(key)) continue;
                    _zielLps.Add(key, pos.LagerPlatzID);
                }
        }

        /// <summary>
        /// Hole Palletten Referenzen, die eiinen Vaterpalette besitzen -> dort steht dann der Eingangs LP
        /// </summary>
        private void TryInitLagerPlatzIdFromVater(MdeBelegPosition pos, MdeBelegPositionReferenzPal mdePal)
        {
            if (mdePal.GescanntMitVersandeinheit == null)
                return;

            // Builds the key the same way as PaletteItem.CollectionKey, so it matches the entries
            // stored in FillVaterPalettenZielLagerPlaetze.
            string key = PaletteItem.GetCollectionKey(mdePal.GescanntMitVersandeinheit.GetValueOrDefault(),
                mdePal.GescanntMitBelegJahr.GetValueOrDefault());

            if (_zielLps.ContainsKey(key)) 
                pos.LagerPlatzID = _zielLps[key];
        }
    }
}
