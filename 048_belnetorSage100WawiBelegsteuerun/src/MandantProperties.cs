namespace belnetor.Sage100.Wawi.Belegsteuerung
{
    /// <summary>
    /// Class for managing mandant properties related to the "Belegsteuerung" (Document Control) module.
    /// </summary>
    public static class MandantProperties
    {
        /// <summary>
        /// Mandant property ID for the fiscal transfer mode for document date and accounting period.
        /// </summary>
        public const int ModusFibuUebergabeBuchungsdatumBuchungsperiode = 250207301; // FIBU Übergabe: Buchungsdatum/-periode
    }
}
