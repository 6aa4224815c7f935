/*
 * Holds up to four pallet label settings, each a name, printer and count: the first label, a
 * second one, the Vk one and the Vater one, which also carries
 * VaterPalettenEtikettLadungstraegerKz.
 */
namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Pallet label reports, printers and counts of an article or account (PalDruckConfigData).
    /// </summary>
    public class PalDruckConfig
    {
        public string PalettenetikettName { get; set; }
        public string PalettenetikettDrucker { get; set; }
        /// <summary>
        /// Counts are nullable, so an unset count stays distinct from zero.
        /// </summary>
        public short? PalettenetikettAnzahl { get; set; }
        public string PalettenetikettName2 { get; set; }
        public string PalettenetikettDrucker2 { get; set; }
        public short? PalettenetikettAnzahl2 { get; set; }
        public string PalettenetikettNameVk { get; set; }
        public string PalettenetikettDruckerVk { get; set; }
        public short? PalettenetikettAnzahlVk { get; set; }
        public string VaterPalettenEtikettName { get; set; }
        public string VaterPalettenEtikettDrucker { get; set; }
        public short? VaterPalettenEtikettAnzahl { get; set; }
        public string VaterPalettenEtikettLadungstraegerKz { get; set; }
    }
}
