namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Settings of one pallet operation that PalettenManagerBase carries (PushBehaviorConfig/PopBehaviorConfig);
    /// the callers in the pallet handler folders add what they read.
    /// </summary>
    public class BehaviorConfig
    {
        /// <summary>
        /// Bit mask of the release states a pallet may have when it is taken or moved: 1 Geliefert, 2 Frei,
        /// 4 Angehalten, 8 Gesperrt; all four unless a config says otherwise.
        /// </summary>
        public int FreigabeStatusZulaessigModus { get; set; } = 15;
        public bool PaletteNegativeMengeZulassig { get; set; }
        public PalettenBestandCheck PalettePruefBestand { get; set; } = PalettenBestandCheck.Ignorieren;
        public PalLagerwirkung LagerWirkung { get; private set; } = PalLagerwirkung.ChangeNothing;
        public bool WithSplit { get; set; }
        public bool ForceSplitFullPalette { get; set; }
        public bool IgnoreWarnungen { get; set; }
        public bool RemoveEmptyChildPaletten { get; set; } = true;
        // set by 078 from the MDE document type
        public bool PalettenLagerplatzAktualizieren { get; set; }
        public bool IstVerteiltePalettenZusammenfassen { get; set; }
        // set by 097's shipping-unit screens: the quantities of a pallet may be changed
        public bool IstMengePalettenAenderbar { get; set; }

        public void SetLagerWirkung(PalLagerwirkung lagerWirkung)
        {
            LagerWirkung = lagerWirkung;
        }
    }
}
