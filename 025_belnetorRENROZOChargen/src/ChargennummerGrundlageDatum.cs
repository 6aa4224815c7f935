namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Which date a batch number is built from (company property 250203836); unset means the
    /// system date.
    /// </summary>
    public enum ChargennummerGrundlageDatum : short
    {
        Systemdatum = 1,
        Belegdatum = 2,
        IstStartterminFaAlternativSystemdatum = 3,
        SollStartterminFaAlternativSystemdatum = 4
    }
}
