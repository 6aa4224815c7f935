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
