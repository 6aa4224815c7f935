/*
 * Replays a list of pallet movements against a set of pallets to work out which pallets are fully
 * in process. Intake and outflow change the quantities of the passed pallets in place. Rebookings
 * add to per-bin copies of the pallet and subtract from the source. After replay, each pallet is
 * compared with a snapshot taken at the start. Simulate resets all state and must run before
 * FullPalettenInProcess is read.
 */
using belnetor.RENROZO.Paletten;
using belnetor.Shared;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    class PalettenBewegungsSimulator
    {
        /// <summary>
        /// Pallets passed to Simulate; their position quantities are changed in place.
        /// </summary>
        private PaletteItemCollection _paletten = null;
        /// <summary>
        /// Snapshot cloned before any movement, used at the end to compare a rebooked copy with its
        /// starting content.
        /// </summary>
        private PaletteItemCollection _palettenInitialized = null;
        /// <summary>
        /// Keys of pallets that end out of stock without any bin copy, or that exist as exactly one
        /// in-stock bin copy identical to the starting pallet.
        /// </summary>
        public HashSet<string> FullPalettenInProcess { get; private set; } = new HashSet<string>();
        /// <summary>
        /// Per target bin id, the pallet copies rebooked onto that bin; a null target bin is stored
        /// under 0.
        /// </summary>
        private Dictionary<int, PaletteItemCollection> _palettenLagerPlaetzeBestand = new Dictionary<int, PaletteItemCollection>();

        /// <summary>
        /// Get all Palettes with the given CollectionKey grouped by LagerplatzID
        /// These are mostly one or zero Palettes
        /// </summary>
        private List<PaletteItem> GetUmgebuchtePalettenList(string collectionKey)
        {
            // Takes the copy from every bin that holds this key; more than one entry means the
            // pallet was spread over several bins.
            var result = new List<PaletteItem>();

            foreach (var item in _palettenLagerPlaetzeBestand.Values.Where(b => b.Contains(collectionKey)))
            {
                result.Add(item[collectionKey]);
            }
            return result;
        }

        /// <summary>
        /// Returns the position of the bin copy on the movement's source bin where the pallet was
        /// moved before, else the passed position of the original pallet
        /// </summary>
        private PalettePosItem GetQuellPalettePos(PalettePosItem palPos, int? quellLagerplatz)
        {
            // Falls back to the original position when no source bin is given, when that bin has
            // no copy of the pallet, or when the copy lacks a position with the same StID.
            if (quellLagerplatz.HasValue && _palettenLagerPlaetzeBestand.TryGetValue(quellLagerplatz.Value, out var palColl) && palColl.Contains(palPos.ParentPalette.CollectionKey))
                return palColl[palPos.ParentPalette.CollectionKey].Positionen.FirstOrDefault(p => p.StID == palPos.StID) ?? palPos;
            return palPos;
        }

        /// <summary>
        /// A pallet or bin copy with nothing left is out of stock
        /// </summary>
        private static void SubstractMenge(PalettePosItem palPos, MengePositionItem menge, bool allowNegative)
        {
            palPos.SubstractMenge(menge, allowNegative);
            // A null base quantity counts as zero. For example, positions with 0 and null mark the
            // pallet out of stock, while one position with 2 keeps it in stock.
            if (palPos.ParentPalette.Positionen.All(p => (p.MengeBasis ?? 0) <= 0))
                palPos.ParentPalette.IstInBestand = false;
        }

        /// <summary>
        /// find corresponding PaletteItem in Paletten and return corresponding PalettePosItem
        /// </summary>
        private PalettePosItem GetPalettePos(PaletteBewegung bew)
        {
            // The key combines shipping unit and document year, so the same shipping unit in
            // another year is a different pallet.
            var collectionKey = PaletteItem.GetCollectionKey(bew.PalPosRef.Versandeinheit, bew.PalPosRef.Belegjahr);

            // Unknown pallets or positions throw instead of being skipped, so every counted
            // movement changes a provided pallet.
            if (!_paletten.Contains(collectionKey))
                throw new ArgumentException("Palette " + collectionKey + " not provided.");
            var pal = _paletten[collectionKey];
            PalettePosItem palPos = pal.Positionen.Where(p => p.StID == bew.PalPosRef.StID).FirstOrDefault();

            if (palPos == null)
                throw new ArgumentException(string.Format("Palette {0} does not contains Position wher stId {1}", collectionKey, bew.PalPosRef.StID));
            return palPos;
        }

        public void Simulate(List<PaletteBewegung> palettenBewegungen, PaletteItemCollection paletten)
        {
            // State is rebuilt on each call, so copies and results from an earlier run don't carry
            // over.
            _paletten = paletten ?? throw new System.ArgumentNullException("paletten");
            _palettenInitialized = _paletten.Clone();
            _palettenLagerPlaetzeBestand = new Dictionary<int, PaletteItemCollection>();
            FullPalettenInProcess = new HashSet<string>();

            // Only movements with a reference and a positive base quantity are replayed.
            foreach (var bew in palettenBewegungen.Where(b => b.PalPosRef != null && b.PalPosRef.MengeBasis > 0))
            {
                if (bew.PalPosRef == null)
                {
                    continue;
                }
                var menge = bew.PalPosRef.ToMengePosition();
                var palPos = GetPalettePos(bew);

                // Intake always goes to the original pallet, not to a bin copy.
                if (bew.LagerWirkung == PalLagerwirkung.Zugang)
                {
                    palPos.AddMenge(menge);
                    palPos.ParentPalette.IstInBestand = true;
                }

                // Outflow takes from the source-bin copy if one exists; negative stock is allowed
                // here.
                if (bew.LagerWirkung == PalLagerwirkung.Abgang)
                    SubstractMenge(GetQuellPalettePos(palPos, bew.QuellLagerplatz), menge, true);

                if (bew.LagerWirkung == PalLagerwirkung.Umbuchung)
                {
                    PaletteItemCollection palColl = null;
                    PaletteItem currentPalet = null;
                    PalettePosItem palpos = null;
                    var quellPos = GetQuellPalettePos(palPos, bew.QuellLagerplatz);
                    if (!_palettenLagerPlaetzeBestand.ContainsKey(bew.ZielLagerplatz ?? 0))
                        _palettenLagerPlaetzeBestand.Add(bew.ZielLagerplatz ?? 0, new PaletteItemCollection());

                    palColl = _palettenLagerPlaetzeBestand[bew.ZielLagerplatz ?? 0];
                    // check if parentPalette exist in collection
                    if (!palColl.Contains(palPos.ParentPalette.CollectionKey))
                    {
                        // On the first rebooking to this bin, the pallet is cloned with all
                        // quantities set to zero, so the copy holds only what is moved there.
                        currentPalet = palPos.ParentPalette.Clone(true);
                        currentPalet.LagerplatzID = bew.ZielLagerplatz ?? 0;
                        foreach (var pos in currentPalet.Positionen)
                            pos.SetMenge(new MengePositionItem());

                        palColl.Add(currentPalet);
                    }
                    // search Position with stid
                    currentPalet = palColl[palPos.ParentPalette.CollectionKey];
                    palpos = currentPalet.Positionen.FirstOrDefault(p => p.StID == palPos.StID);
                    palpos.AddMenge(menge);
                    currentPalet.IstInBestand = true;
                    // substract from sorce
                    SubstractMenge(quellPos, menge, false);
                }
            }
            // Example: a pallet rebooked whole to bin 5 leaves one in-stock copy that equals the
            // snapshot, so it is added. If it is split over bins 5 and 6, it is skipped. If it is
            // never rebooked and is taken out completely, it is added.
            foreach (PaletteItem pal in paletten)
            {
                var palettenAtSameLagerplatz = GetUmgebuchtePalettenList(pal.CollectionKey).Where(p => p.IstInBestand);
                if (palettenAtSameLagerplatz.Count() > 0)
                {
                    if (palettenAtSameLagerplatz.Count() > 1)
                        continue;
                    var palFound = palettenAtSameLagerplatz.First();
                    var compare = _palettenInitialized[pal.CollectionKey];
                    if (compare.IsIdentical(palFound))
                        FullPalettenInProcess.Add(palFound.CollectionKey);
                }
                else
                {
                    if (!pal.IstInBestand)
                        FullPalettenInProcess.Add(pal.CollectionKey);
                }
            }
        }
    }
}
