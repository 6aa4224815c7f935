namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Which date a serial number is built from (company property 250209236); unset means the
    /// system date.
    /// </summary>
    public enum SeriennummerGrundlageDatum : short
    {
        Systemdatum = 1,
        Belegdatum = 2,
        IstStartterminFaAlternativSystemdatum = 3,
        SollStartterminFaAlternativSystemdatum = 4
    }
}
