namespace belnetor.Sage100.Wawi.Mde.Freigabe
{
    /// <summary>
    /// Sets how the delivery date is checked against the release date range: not at all, a message
    /// only, or a message that also stops processing.
    /// </summary>
    public enum BelegPositionLieferterminCheckMode 
        : short
    {
        /// <summary>
        /// Keine Prüfung auf LT
        /// </summary>
        NoCheck = 0,
        /// <summary>
        /// Prüfung auf LT im Datumsbereich der Freigabe (nur Meldung)
        /// </summary>
        CheckLieferterminByDate = 1,
        /// <summary>
        /// Prüfung auf LT im Datumsbereich der Freigabe (mit Meldung + Verarbeitungs-Stopp)
        /// </summary>
        FreigabeLieferterminByDate = 2,
        // name of the release macro (077)
        No = NoCheck
    }
}
