using System.Collections.Generic;
using System.Linq;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Cache für Paletten
    /// </summary>
    public class PalettenCache
    {
        private PaletteItemCollection _paletten = new PaletteItemCollection();
        private PaletteItemCollection _Initialpaletten = new PaletteItemCollection();

        public PaletteItemCollection Paletten
        {
            get { return _paletten; }
        }


        /// <summary>
        /// Gibt die Palette zurück
        /// </summary>
        /// <param name="versandeinheit"></param>
        /// <param name="belegJahr"></param>
        /// <returns></returns>
        public PaletteItem Get(long versandeinheit, short belegJahr)
        {
            // The key is built from shipping unit and document year, so the same unit in another
            // year is a different entry.
            var key = PaletteItem.GetCollectionKey(versandeinheit, belegJahr);
            // Returns null when the pallet is not cached.
            if (!_paletten.Contains(key)) return null;
            return _paletten[key];
        }
        /// <summary>
        /// Fügt Palette hinzu
        /// </summary>
        /// <param name="palette"></param>
        public void Add(PaletteItem palette)
        {
            // An existing entry with the same key is kept and the new pallet is ignored; use
            // AddOrReplace to replace it.
            if (_paletten.Contains(palette.CollectionKey)) return;
            _paletten.Add(palette);
            // the pallet as loaded, for the delta of this run (GetDelta)
            if (!_Initialpaletten.Contains(palette.CollectionKey)) _Initialpaletten.Add(palette.Clone(true));
        }

        /// <summary>
        /// What this run changed on the pallets against their loaded state (078 reservations), per position and batch:
        /// the change of quantity, or 0 for a position that is now empty or gone.
        /// </summary>
        internal PalPosReferenceItemCollection GetDelta()
        {
            var result = new PalPosReferenceItemCollection();
            foreach (var key in _paletten.Select(p => p.CollectionKey).Union(_Initialpaletten.Select(p => p.CollectionKey)).ToList())
            {
                var now = _paletten.Contains(key) ? _paletten[key].Positionen.ToFlatList() : new List<PalettePosItem>();
                var before = _Initialpaletten.Contains(key) ? _Initialpaletten[key].Positionen.ToFlatList() : new List<PalettePosItem>();
                var pal = _paletten.Contains(key) ? _paletten[key] : _Initialpaletten[key];
                foreach (var stId in now.Select(p => p.StID).Union(before.Select(p => p.StID)))
                {
                    var posNow = now.FirstOrDefault(p => p.StID == stId);
                    var posBefore = before.FirstOrDefault(p => p.StID == stId);
                    decimal mengeNow = posNow?.MengeBasis ?? 0, mengeBefore = posBefore?.MengeBasis ?? 0;
                    var item = new PalPosReferenceItem { Mandant = pal.Mandant, Versandeinheit = pal.Versandeinheit, Belegjahr = pal.Belegjahr, StID = stId, MengeBasis = mengeNow == 0 ? 0 : mengeNow - mengeBefore };
                    var chargenNow = posNow?.Chargen.ToList() ?? new List<PalettePosChargeItem>();
                    var chargenBefore = posBefore?.Chargen.ToList() ?? new List<PalettePosChargeItem>();
                    foreach (var charge in chargenNow.Select(c => c.Charge).Union(chargenBefore.Select(c => c.Charge)))
                    {
                        var menge = mengeNow == 0 ? 0 : chargenNow.Where(c => c.Charge == charge).Sum(c => c.Menge) - chargenBefore.Where(c => c.Charge == charge).Sum(c => c.Menge);
                        if (mengeNow == 0 || menge != 0)
                            item.Chargen.Add(new PalettePosChargeItem { Mandant = pal.Mandant, Versandeinheit = pal.Versandeinheit, Belegjahr = pal.Belegjahr, StID = stId, Charge = charge, Menge = menge });
                    }
                    if (mengeNow == mengeBefore && item.Chargen.Count == 0 || posBefore == null && mengeNow == 0) continue;
                    result.Add(item);
                }
            }
            return result;
        }
        /// <summary>
        /// Fügt Palette hinzu, falls vorhanden wird sie ersetzt
        /// </summary>
        /// <param name="palette"></param>
        public void AddOrReplace(PaletteItem palette)
        {
            // Removing first avoids a duplicate-key add; the replacement goes in as a new entry.
            if (_paletten.Contains(palette.CollectionKey)) _paletten.Remove(palette.CollectionKey);
            _paletten.Add(palette);
        }
        /// <summary>
        /// Leert den Cache
        /// </summary>
        internal void Clear()
        {
            _paletten.Clear();
            _Initialpaletten.Clear();
        }
    }
}
