namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Value 2 is unassigned, so keep 3 and 4 as they are.
    /// </summary>
    public enum PalEtikettSofortScannenBuchen
    {
        NichtScannen = 0,
        SofortScannen = 1,
        SofortScannenUndBuchen = 3,
        SofortScannenAusArbeitsplatz = 4,
        // names of 095: book at once; per workstation of abaPalettenArbeitsplaetze; per PPS workstation (ELBELORPpsArbeitsplaetze)
        SofortBuchen = SofortScannenUndBuchen,
        SofortBuchen_AP_abaPalettenArbeitsplaetze = SofortScannenAusArbeitsplatz,
        SofortBuchen_AP_ELBELORPpsArbeitsplaetze = 5,
        // names of 090: book always; book only at the last production work place
        BestandsBuchung = SofortScannenUndBuchen,
        BestandsBuchungAmLetztenProduktionsarbeitsplatz = SofortScannenAusArbeitsplatz
    }
}
